Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

''' <summary>
''' Name lookups ignore case under the current culture, but the validity prefixes "fl_p_" and
''' "fl_t_" are matched with StartsWith, which is case-sensitive.
''' </summary>
Public Module CrReportExtensions

    ''' <summary>Überprüfen ob ein Report ein gewünschter "Parameter" existiert</summary>
    ''' <param name="crReport">Report, der überprüft werden soll</param>
    ''' <param name="parName">gewünschter Parametername</param>
    ''' <param name="onlyIsValidParams">nur gültige Parameter berücksichtigen</param>
    <Runtime.CompilerServices.Extension>
    Public Function IsParameterExists(ByVal crReport As ReportDocument,
                                      ByVal parName As String,
                                      Optional ByVal onlyIsValidParams As Boolean = True) As Boolean
        If crReport Is Nothing Then
            Throw New ArgumentNullException("crReport")
        End If

        For Each par As ParameterField In crReport.ParameterFields
            If onlyIsValidParams Then
                ' An invalid parameter with a matching name is skipped, so the result is False
                ' unless another valid parameter matches.
                If IsParamValid(par) AndAlso String.Equals(parName, par.Name, StringComparison.CurrentCultureIgnoreCase) Then
                    Return True
                End If
            Else
                If String.Equals(parName, par.Name, StringComparison.CurrentCultureIgnoreCase) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>Überprüfen ob ein Report ein gewünschter "Formel" existiert (in Subreports)</summary>
    ''' <param name="crReport">Report, der überprüft werden soll</param>
    ''' <param name="textName">gewünschter Formel-Name</param>
    ''' <param name="onlyIsValidField">nur gültige Felder berücksichtigen</param>
    Public Function IsFormulaFieldExists(ByVal crReport As ReportDocument,
                                         ByVal textName As String,
                                         Optional ByVal onlyIsValidField As Boolean = True) As Boolean
        If crReport Is Nothing Then
            Throw New ArgumentNullException("crReport")
        End If
        'eigene Felder checken
        For Each fld As FormulaFieldDefinition In crReport.DataDefinition.FormulaFields
            If onlyIsValidField Then
                If IsFieldValid(fld) AndAlso String.Equals(textName, fld.Name, StringComparison.CurrentCultureIgnoreCase) Then
                    Return True
                End If
            Else
                If String.Equals(textName, fld.Name, StringComparison.CurrentCultureIgnoreCase) Then
                    Return True
                End If
            End If
        Next
        'Subreports checken -> muss nur in der Headersektion kein Subreport sein.
        If crReport.IsSubreport Then Return False
        ' Each subreport is searched with the same validity rule as the main report.
        For Each subReport As ReportDocument In crReport.Subreports
            If IsFormulaFieldExists(subReport, textName, onlyIsValidField) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>Parameter-Objekt nach Namen suchen</summary>
    ''' <param name="crReport">Report-Objekt, welches durchsucht werden soll</param>
    ''' <param name="parName">gewünschter Parametername</param>
    <Runtime.CompilerServices.Extension>
    Public Function GetParameterFieldByName(ByVal crReport As ReportDocument,
                                            ByVal parName As String) As ParameterField
        If crReport Is Nothing Then
            Throw New ArgumentNullException("crReport")
        End If
        'gefundenes Element zurückgeben
        For Each par As ParameterField In crReport.ParameterFields
            ' Returns the first matching parameter whether or not it passes IsParamValid; Nothing
            ' when there is no match.
            If String.Equals(parName, par.Name, StringComparison.CurrentCultureIgnoreCase) Then
                Return par
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>Überprüfen ob ein Report ein gewünschter "Formel" (Formelfeld) existiert (kein Subreports)</summary>
    ''' <param name="crReport">Report, der überprüft werden soll</param>
    ''' <param name="textName">gewünschter Formel-Name</param>
    <Runtime.CompilerServices.Extension>
    Public Function GetFormulaFieldByName(ByVal crReport As ReportDocument,
                                          ByVal textName As String) As FormulaFieldDefinition
        If crReport Is Nothing Then
            Throw New ArgumentNullException("crReport")
        End If
        ' Unlike IsFormulaFieldExists, this neither searches subreports nor checks validity.
        For Each fld As FormulaFieldDefinition In crReport.DataDefinition.FormulaFields
            If String.Equals(textName, fld.Name, StringComparison.CurrentCultureIgnoreCase) Then
                Return fld
            End If
        Next
        Return Nothing
    End Function

    Public Function IsParamValid(ByVal param As ParameterField) As Boolean
        If param Is Nothing Then Return False
        ' Only parameters of the ReportParameter type are accepted.
        If param.ReportParameterType <> ParameterType.ReportParameter Then Return False      'keine Parameter keine Verarbeitung
        ' Any name starting with "fl_p_" has at least five characters, so the prefix check alone
        ' decides; "FL_P_x" is rejected.
        If param.Name.Length <= 4 OrElse param.Name.StartsWith("fl_p_") = False Then Return False 'langer Paramname und korr. Vorsilbe
        Return True
    End Function

    Public Function IsFieldValid(ByVal field As FormulaFieldDefinition) As Boolean
        If field Is Nothing Then Return False
        If field.Kind <> FieldKind.FormulaField Then Return False                       'keine Feld keine Verarbeitung
        ' Only formula fields that return a string qualify.
        If field.ValueType <> FieldValueType.StringField Then Return False              'keine Strings keine Verarbeitung
        If field.Name.Length <= 4 OrElse field.Name.StartsWith("fl_t_") = False Then Return False  'langer Feldname und korr. Vorsilbe
        Return True
    End Function

End Module
