Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Ixtelix.Data

''' <summary>
'''    Table keeping details of parameter fields used by "DD manual" and DD into Database
''' </summary>
<DisplayName("Parameterdetails"),
Description("Tabelle: tblASParameterDetails. Table keeping details of parameter fields" & vbTab & " used by """"DD manual"" & DD into Database"),
GridEditable(False),
EntityClassMetadata(TableName:="tblASParameterDetails", DataTableName:="ParameterDetails", ConflictOption:=System.Data.ConflictOption.OverwriteChanges, FilteringOnServer:=False, DefaultSort:="DetailSort")>
Partial Public Class ParameterDetail
  Inherits DataRowObject(Of ReportServerManager)

  ''' <summary>
  ''' Column names of DetTable, loaded on first read and cached until DetTable changes or the
  ''' manager's language logic resets them.
  ''' </summary>
  Public ReadOnly Property DBTableColumns As ObservableCollection(Of String)
    Get
      ' Without a manager a fresh empty list is returned and nothing is cached, so a read after
      ' a manager is set still loads the real columns.
      If Manager Is Nothing Then Return New ObservableCollection(Of String)

      If _dbTableColumns Is Nothing Then _dbTableColumns = Manager.GetDBColumns(DetTable)
      Return _dbTableColumns
    End Get
  End Property

  Private _dbTableColumns As ObservableCollection(Of String)
  Private _displayName As String


  ''' <remark>reset dbTableColumns when table is set</remark>
  Protected Overrides Sub OnPropertyChanged(propertyName As String)
    MyBase.OnPropertyChanged(propertyName)

    Select Case propertyName
      ' DisplayName is derived from these four fields, so bindings on it must refresh whenever
      ' any of them changes.
      Case NameOf(DetSelectionDesc), NameOf(Dispfield1), NameOf(Dispfield2), NameOf(Dispfield3)
        _displayName = Nothing
        MyBase.OnPropertyChanged("DisplayName")

      ' A new table makes the cached column list stale here and in the detail row of every
      ' linked selection.
      Case NameOf(DetTable)
        ResetDBColumns()
        For Each item As ParamDetSelection In ParamDetSelections
          item.ParamDet.ResetDBColumns()
        Next

    End Select
  End Sub


  Private Sub ResetDBColumns()
    ' With a manager the list is reloaded at once rather than cleared, so the notification below
    ' already carries the new columns. Without one it is cleared and loaded on the next read.
    If Manager Is Nothing Then
      _dbTableColumns = Nothing
    Else
      _dbTableColumns = Manager.GetDBColumns(DetTable)
    End If
    MyBase.OnPropertyChanged("DBTableColumns")
  End Sub

  ''' <summary>
  '''   Überprüft die gültigkeit dieser Instanz. Hier Überschrieben.
  '''   Folgendes wird getestet:
  '''   <list type="bullet">
  '''     <item>wenn ParType 3 oder 8 ist, muss eine tabelle gewählt sein, ein ReturnWert und ein Dispfield 1</item>
  '''     <item>
  '''       wenn ParType 2 oder 7 ist, muss ein Displayname und ein Returnwert eingegeben sein
  '''       und der Returnwert muss zum Datentyp des zugewiesenen Parameters passen
  '''     </item>
  '''   </list>
  ''' </summary>
  ''' <returns>true wenn alles i.o.</returns>
  Protected Overrides Function Validating() As Boolean
    Dim isOk As Boolean = True

    ' Without a parameter or its type no rule applies and the row counts as valid.
    If Param Is Nothing OrElse Param.ParameterType Is Nothing Then Return isOk

    ' Types 3 and 8 read their choices from a table. Every check runs even after a failure, so
    ' each missing field gets its own error.
    If Param.ParameterType.ParType = ParType.TableComboBox OrElse Param.ParameterType.ParType = ParType.ChkTableComboBox Then
      If String.IsNullOrWhiteSpace(DetTable) Then
        SetColumnError(RptSrvApiStrings.ErrorMustSelectTable, NameOf(DetTable))
        isOk = False
      End If
      If String.IsNullOrWhiteSpace(DetSelectionVal) Then
        SetColumnError(RptSrvApiStrings.ErrorMustSelectTableFieldForRetValue, NameOf(DetSelectionVal))
        isOk = False
      End If
      If String.IsNullOrWhiteSpace(Dispfield1) Then  'display = first
        SetColumnError(RptSrvApiStrings.ErrorMustSelectTableFieldForDisplay, NameOf(Dispfield1))
        isOk = False
      End If

      ' The SQL test runs on the parent parameter even when the column checks above already
      ' failed.
      Dim msg As String = ""
      If Not Param.TestSqlString(msg) Then
        SetError(msg)
        isOk = False
      End If

    ElseIf Param.ParameterType.ParType = ParType.ManualComboBox OrElse Param.ParameterType.ParType = ParType.ChkManualComboBox Then
      If String.IsNullOrWhiteSpace(DisplayName) Then
        SetColumnError(RptSrvApiStrings.ErrorMustEnterName, NameOf(DisplayName))
        isOk = False
      End If

      If String.IsNullOrWhiteSpace(DetSelectionVal) Then
        SetColumnError(RptSrvApiStrings.ErrorMustEnterValue, NameOf(DetSelectionVal))
        isOk = False
      Else
        Dim result As Object = Nothing
        ' The return value must convert to the parent parameter's type. It is only tried when it
        ' is not blank.
        If Not Param.ParCrType.TryParseToParamType(DetSelectionVal, result) Then
          SetColumnError(RptSrvApiStrings.ErrorCannotConvertReturnValue, NameOf(DetSelectionVal))
          isOk = False
        End If
      End If
    End If

    Return isOk
  End Function

  ''' <remark>
  ''' otherwise Foreign Key-Constraint ( -> constraint in datebase) 
  ''' violation  (Beim Löschen einer detail Paramzeile -> foreign Key-Constraint)
  ''' </remark>
  Protected Overrides Function DeleteReferenceData() As Boolean
    ' Counting down keeps the remaining indexes valid if Delete removes the item from the list.
    For index = ParamDetSelections.Count - 1 To 0 Step -1
      If Not ParamDetSelections(index).Delete() Then Return False
    Next
    ' The deleted selections are saved before this row goes, so no selection still points at it.
    ' Any failure stops the delete.
    If Not ParamDetSelections.Save(False) Then Return False

    Return True
  End Function

  ''' <summary>
  ''' There is nothing to save here. Returning True lets the save of this row go on.
  ''' </summary>
  Protected Overrides Function SaveReferenceData() As Boolean
    Return True
  End Function

End Class
