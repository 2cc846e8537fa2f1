' Holds the header record of a dump (company, business year, option code, flavour, export date,
' database and application details) and converts it to and from a pipe-separated field list. The
' constructor taking a list picks one of three layouts by its field count, 16, 8 or 9, and each
' Init method converts blank numeric fields to defaults and collects every conversion error into a
' single exception. ToTextLine writes the 16-field layout back, preceded by a row-type field.
' OptionInfo is computed lazily from Flavour and OptionCode and cached; the setters of OptionCode
' and OptionCodeInfo clear the cache so it is rebuilt on the next read.
Imports System
Imports System.Text

Public Class DumpHeader
    Public Sub New()
        ExportDate = DateTime.Now
    End Sub

    Public Sub New(ByVal data As List(Of String))
        Me.New()
        If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
        ' The field count alone selects the layout, so a list of any other length is rejected
        ' before any property is set.
        If (data.Count <> 16 AndAlso data.Count <> 8 AndAlso data.Count <> 9) Then Throw New ArgumentException(GlobalStrings.ArgExNoValidArraySize, NameOf(data))
        If data.Count = 16 Then Me.InitHeader(data)
        If data.Count = 8 Then Me.InitHeader8Fields(data)
        If data.Count = 9 Then Me.InitHeaderOld(data)
    End Sub

    ''' <summary>
    ''' Written as the first field of ToTextLine; the Init methods never read it, so their index 0
    ''' is the field that follows it.
    ''' </summary>
    Public ReadOnly Property RowType As Char = "O"c
    Public Property OptionCode As Integer
        Get
            Return _OptionCode
        End Get
        Set(value As Integer)
            ' Assigning an equal value keeps the cached OptionInfo; only a real change clears it.
            If Object.Equals(_OptionCode, value) Then Exit Property
            _OptionCode = value
            _OptionInfo = Nothing
        End Set
    End Property

    Public Property CompanyNr As Integer
    Public Property BusinessYearNr As Integer
    Public Property CompanyName As String

    Public Property OptionCodeInfo As String
        Get
            Return _OptionCodeInfo
        End Get
        Set(value As String)
            If Object.Equals(_OptionCodeInfo, value) Then Exit Property
            _OptionCodeInfo = value
            _OptionInfo = Nothing
        End Set
    End Property

    Public Property DbShemaVersion As Integer
    Public Property AppVersion As String
    Public Property Flavour As Integer
    ''' <summary>
    ''' Derived from Flavour on every read, and written by ToTextLine only as output: InitHeader
    ''' skips that field (index 10) when reading.
    ''' </summary>
    Public ReadOnly Property FlavourName As String
        Get
            Return Utils.GetFlavour(Flavour)
        End Get
    End Property

    Public ReadOnly Property ExportDate As DateTime
    Public Property DBName As String
    Public Property SqlServer As String
    Public Property DBAppName As String
    Public Property DBAppVersion As String

    Private _HasBabDir As Boolean
    ''' <summary>
    ''' These directory flags can be set only from inside the assembly; none of the shown parsing
    ''' sets them.
    ''' </summary>
    Public Property HasBabDir As Boolean
        Get
            Return _HasBabDir
        End Get
        Friend Set(value As Boolean)
            _HasBabDir = value
        End Set
    End Property

    Private _HasRptDir As Boolean
    Public Property HasRptDir As Boolean
        Get
            Return _HasRptDir
        End Get
        Friend Set(value As Boolean)
            _HasRptDir = value
        End Set
    End Property

    Private _HasZipDir As Boolean
    Public Property HasZipDir As Boolean
        Get
            Return _HasZipDir
        End Get
        Friend Set(value As Boolean)
            _HasZipDir = value
        End Set
    End Property

    Private _HasBinaryDir As Boolean
    Public Property HasBinaryDir As Boolean
        Get
            Return _HasBinaryDir
        End Get
        Friend Set(value As Boolean)
            _HasBinaryDir = value
        End Set
    End Property

    ''' <summary>
    ''' UTF-8 unless InitHeaderOld switches it to the system default encoding for the old 9-field
    ''' layout.
    ''' </summary>
    Public ReadOnly Property TextEncoding As System.Text.Encoding = System.Text.Encoding.UTF8
    Private _OptionInfo As OptionInfo
    Private _OptionCode As Integer
    Private _OptionCodeInfo As String

    Public ReadOnly Property OptionInfo As OptionInfo
        Get
            ' Built on first read and reused until OptionCode or OptionCodeInfo changes.
            If _OptionInfo Is Nothing Then _OptionInfo = GetOptionInfo()
            Return _OptionInfo
        End Get
    End Property

    Public ReadOnly Property DisplayCompany As String
        Get
            ' CompanyNr 12 with name "Muster" gives "12 - Muster"; zero or a negative number gives
            ' the NotSpecified text instead.
            If Me.CompanyNr > 0 Then
                Dim sb As New StringBuilder
                sb.Append(Me.CompanyNr)
                sb.Append(" - ")
                sb.Append(Me.CompanyName)
                Return sb.ToString
            End If
            Return GlobalStrings.NotSpecified
        End Get
    End Property

    ''' <summary>
    ''' Index n here lines up with field n+1 of ToTextLine. Indexes 7, 8 and 10 are never read, so
    ''' the two extra separators and the flavour name do not affect parsing.
    ''' </summary>
    Friend Sub InitHeader(ByVal data As List(Of String))
        If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
        If data.Count <> 16 Then Throw New ArgumentException(GlobalStrings.ArgExNoValidArraySize16, NameOf(data))
        Dim errMsg As String = ""
        ' A blank option code becomes -1, the value GetOptionInfo treats as not specified. Passing
        ' the property ByRef to TryParse writes the result back through its setter, which also
        ' clears the OptionInfo cache.
        If String.IsNullOrWhiteSpace(data(0)) Then
            Me.OptionCode = -1
        ElseIf Not Integer.TryParse(data(0), Me.OptionCode) Then
            ' Error texts use 1-based field numbers, so data(0) is reported as field 1; only the
            ' first message is added without a leading line break.
            errMsg &= String.Format(GlobalStrings.ErrConvertFieldToInteger, 1)
        End If
        If String.IsNullOrWhiteSpace(data(1)) Then
            Me.CompanyNr = 0
        ElseIf Not Integer.TryParse(data(1), Me.CompanyNr) Then
            If errMsg <> "" Then errMsg &= vbNewLine
            errMsg &= String.Format(GlobalStrings.ErrConvertFieldToInteger, 2)
        End If
        If String.IsNullOrWhiteSpace(data(2)) Then
            Me.BusinessYearNr = 0
        ElseIf Not Integer.TryParse(data(2), Me.BusinessYearNr) Then
            If errMsg <> "" Then errMsg &= vbNewLine
            errMsg &= String.Format(GlobalStrings.ErrConvertFieldToInteger, 3)
        End If
        Me.CompanyName = data(3)
        Me.OptionCodeInfo = data(4)
        If String.IsNullOrWhiteSpace(data(5)) Then
            Me.DbShemaVersion = 0
        ElseIf Not Integer.TryParse(data(5), Me.DbShemaVersion) Then
            If errMsg <> "" Then errMsg &= vbNewLine
            errMsg &= String.Format(GlobalStrings.ErrConvertFieldToInteger, 6)
        End If
        Me.AppVersion = data(6)
        ' Parsing goes on after a bad field, so every conversion problem is reported in one
        ' message.
        If String.IsNullOrWhiteSpace(data(9)) Then
            Me.Flavour = 0
        ElseIf Not Integer.TryParse(data(9), Me.Flavour) Then
            If errMsg <> "" Then errMsg &= vbNewLine
            errMsg &= String.Format(GlobalStrings.ErrConvertFieldToInteger, 10)
        End If

        If String.IsNullOrWhiteSpace(data(11)) Then
            ' A blank date replaces the construction-time default with Date.MinValue instead of
            ' leaving DateTime.Now.
            Me._ExportDate = Date.MinValue
        ElseIf Not DateTime.TryParse(data(11), Me._ExportDate) Then
            If errMsg <> "" Then errMsg &= vbNewLine
            errMsg &= String.Format(GlobalStrings.ErrConvertFieldToDate, 12)
        End If
        Me.DBName = data(12)
        Me.SqlServer = data(13)
        Me.DBAppName = data(14)
        Me.DBAppVersion = data(15)
        ' The exception is thrown only after all fields were assigned, so the object already holds
        ' whatever did convert.
        If errMsg <> "" Then Throw New ArgumentException(errMsg, NameOf(data))
    End Sub

    <System.Obsolete()>
    Friend Sub InitHeader8Fields(ByVal data As List(Of String))
        If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
        If data.Count <> 8 Then Throw New ArgumentException(GlobalStrings.ArgExNoValidArraySize8, NameOf(data))
        Dim errMsg As String = ""
        If String.IsNullOrWhiteSpace(data(0)) Then
            Me.CompanyNr = 0
        ElseIf Not Integer.TryParse(data(0), Me.CompanyNr) Then
            If errMsg <> "" Then errMsg &= vbNewLine
            errMsg &= String.Format(GlobalStrings.ErrConvertFieldToInteger, 1)
        End If
        If String.IsNullOrWhiteSpace(data(1)) Then
            Me.BusinessYearNr = 0
        ElseIf Not Integer.TryParse(data(1), Me.BusinessYearNr) Then
            If errMsg <> "" Then errMsg &= vbNewLine
            errMsg &= String.Format(GlobalStrings.ErrConvertFieldToInteger, 2)
        End If
        If String.IsNullOrWhiteSpace(data(2)) Then
            Me.Flavour = 0
        ElseIf Not Integer.TryParse(data(2), Me.Flavour) Then
            If errMsg <> "" Then errMsg &= vbNewLine
            errMsg &= String.Format(GlobalStrings.ErrConvertFieldToInteger, 3)
        End If
        ' Unlike the 16-field layout, a blank date is not defaulted here: it fails TryParse and is
        ' reported as field 5.
        If Not DateTime.TryParse(data(4), Me._ExportDate) Then
            If errMsg <> "" Then errMsg &= vbNewLine
            errMsg &= String.Format(GlobalStrings.ErrConvertFieldToDate, 5)
        End If
        Me.DBName = data(5)
        Me.DBAppName = data(6)
        Me.DBAppVersion = data(7)
        If errMsg <> "" Then Throw New ArgumentException(errMsg, NameOf(data))
    End Sub

    <System.Obsolete()>
    Friend Sub InitHeaderOld(ByVal data As List(Of String))
        If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
        If data.Count <> 9 Then Throw New ArgumentException(GlobalStrings.ArgExNoValidArraySize9, NameOf(data))
        ' Old dumps were written in the system default encoding rather than UTF-8.
        Me._TextEncoding = System.Text.Encoding.Default
        Dim errMsg As String = ""
        If String.IsNullOrWhiteSpace(data(0)) Then
            Me.OptionCode = -1
        ElseIf Not Integer.TryParse(data(0), Me.OptionCode) Then
            errMsg &= String.Format(GlobalStrings.ErrConvertFieldToInteger, 1)
        End If
        If String.IsNullOrWhiteSpace(data(1)) Then
            Me.CompanyNr = 0
        ElseIf Not Integer.TryParse(data(1), Me.CompanyNr) Then
            If errMsg <> "" Then errMsg &= vbNewLine
            errMsg &= String.Format(GlobalStrings.ErrConvertFieldToInteger, 2)
        End If
        If String.IsNullOrWhiteSpace(data(2)) Then
            Me.BusinessYearNr = 0
        ElseIf Not Integer.TryParse(data(2), Me.BusinessYearNr) Then
            If errMsg <> "" Then errMsg &= vbNewLine
            errMsg &= String.Format(GlobalStrings.ErrConvertFieldToInteger, 3)
        End If
        Me.CompanyName = data(3)
        Me.OptionCodeInfo = data(4)
        If String.IsNullOrWhiteSpace(data(5)) Then
            Me.DbShemaVersion = 0
        ElseIf Not Integer.TryParse(data(5), Me.DbShemaVersion) Then
            If errMsg <> "" Then errMsg &= vbNewLine
            errMsg &= String.Format(GlobalStrings.ErrConvertFieldToInteger, 6)
        End If
        Me.AppVersion = data(6)
        If errMsg <> "" Then Throw New ArgumentException(errMsg, NameOf(data))
    End Sub

    Public Function ToTextLine() As String
        ' A blank option text is filled from the option's label before writing; this assignment
        ' also clears the OptionInfo cache.
        If String.IsNullOrWhiteSpace(OptionCodeInfo) Then OptionCodeInfo = Me.OptionInfo.Label
        Dim sb As New StringBuilder
        sb.Append(RowType)
        sb.Append("|")
        sb.Append(OptionCode)
        sb.Append("|")
        sb.Append(CompanyNr)
        sb.Append("|")
        sb.Append(BusinessYearNr)
        sb.Append("|")
        sb.Append(CompanyName)
        sb.Append("|")
        sb.Append(OptionCodeInfo)
        sb.Append("|")
        sb.Append(DbShemaVersion)
        sb.Append("|")
        sb.Append(AppVersion)
        sb.Append("|") 'obs 7.5
        sb.Append("|") 'butik 7.6
        sb.Append("'.")
        sb.Append("|")
        sb.Append(Flavour)
        sb.Append("|")
        sb.Append(FlavourName)
        sb.Append("|")
        ' "G" is the general date and time pattern of the current culture, and DateTime.TryParse
        ' reads it back under the same culture in InitHeader.
        sb.Append(ExportDate.ToString("G"))
        sb.Append("|")
        sb.Append(DBName)
        sb.Append("|")
        sb.Append(SqlServer)
        sb.Append("|")
        sb.Append(DBAppName)
        sb.Append("|")
        sb.Append(DBAppVersion)
        ' The trailing separator leaves an empty last field after the 17 written values.
        sb.Append("|")
        Return sb.ToString
    End Function

    Private Function GetOptionInfo() As OptionInfo
        Dim notSpecified As New OptionInfo(-1, GlobalStrings.OptCodeInfoNone, "", "", True)
        ' Negative codes, unknown flavours and unknown codes within a flavour all fall back to
        ' this entry with code -1.
        If OptionCode < 0 Then Return notSpecified
        Select Case Me.Flavour
            ' Flavours 1 and 2/3 share codes 0 and 1 and differ only in the texts for code 2; the
            ' last constructor argument is IsHidden, which is False only for code 2 here and codes
            ' 2 and 3 of flavour 5.
            Case 1
                Select Case OptionCode
                    Case 0
                        Return New OptionInfo(OptionCode, GlobalStrings.OptCode0FullDB, GlobalStrings.OptCode0FullDB, Me.OptionCodeInfo, True)
                    Case 1
                        Return New OptionInfo(OptionCode, GlobalStrings.OptCode1Client, GlobalStrings.OptCode1Client, "", True)
                    Case 2
                        Return New OptionInfo(OptionCode, GlobalStrings.OboOptCode2Info, GlobalStrings.OboOptCode2Label, Me.OptionCodeInfo, False)
                    Case Else
                        Return notSpecified
                End Select

            Case 2, 3
                Select Case OptionCode
                    Case 0
                        Return New OptionInfo(OptionCode, GlobalStrings.OptCode0FullDB, GlobalStrings.OptCode0FullDB, Me.OptionCodeInfo, True)
                    Case 1
                        Return New OptionInfo(OptionCode, GlobalStrings.OptCode1Client, GlobalStrings.OptCode1Client, "", True)
                    Case 2
                        Return New OptionInfo(OptionCode, GlobalStrings.ColOptCode2Info, GlobalStrings.ColOptCode2Label, Me.OptionCodeInfo, False)
                    Case Else
                        Return notSpecified
                End Select

            Case 5
                Select Case OptionCode
                    Case 1
                        Return New OptionInfo(OptionCode, GlobalStrings.RptOptCode1Info, GlobalStrings.RptOptCode1Label, Me.OptionCodeInfo, True)
                    Case 2
                        ' For report groups and reports, the group or report label is removed from
                        ' the front of OptionCodeInfo so only the name remains.
                        Return New OptionInfo(OptionCode, GlobalStrings.RptOptGrpInfo, GlobalStrings.RptOptGrpLabel, RemoveLabel(Me.OptionCodeInfo, GlobalStrings.RptOptGrpLabel), False)
                    Case 3
                        Return New OptionInfo(OptionCode, GlobalStrings.RptOptRptInfo, GlobalStrings.RptOptRptLabel, RemoveLabel(Me.OptionCodeInfo, GlobalStrings.RptOptRptLabel), False)
                    Case 4
                        Return New OptionInfo(OptionCode, GlobalStrings.RptOptDefault, GlobalStrings.RptOptDefault, Me.OptionCodeInfo, True)
                    Case 5
                        Return New OptionInfo(OptionCode, GlobalStrings.RptOptUserRpt, GlobalStrings.RptOptUserRpt, Me.OptionCodeInfo, True)
                    Case 6
                        Return New OptionInfo(OptionCode, GlobalStrings.RptOptVariables, GlobalStrings.RptOptVariables, Me.OptionCodeInfo, True)
                    Case Else
                        Return notSpecified

                End Select

            Case Else
                Return notSpecified
        End Select

    End Function

    ''' <summary>
    ''' Removes a leading label plus the one separator character after it. Text "Group: Sales" with
    ''' label "Group" gives Substring(6) = " Sales", trimmed to "Sales"; text not starting with the
    ''' label, or no longer than it, comes back unchanged.
    ''' </summary>
    Private Function RemoveLabel(text As String, label As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return text
        If String.IsNullOrWhiteSpace(label) Then Return text
        If text.Length <= label.Length Then Return text
        If text.StartsWith(label) Then
            Return text.Substring(label.Length + 1).Trim()
        End If
        Return text
    End Function

End Class

''' <summary>
''' Immutable description of a dump option: the number, its name and label, the extra text shown
''' with it, and whether it is hidden.
''' </summary>
Public Class OptionInfo
    Public Sub New(code As Integer, name As String, label As String, displayInfo As String, isHidden As Boolean)
        ' A name is required because DisplayName always prints it.
        If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentNullException(NameOf(name))
        _Code = code
        _Name = name
        _Label = label
        _DisplayInfo = displayInfo
        _IsHidden = isHidden
    End Sub

    Public ReadOnly Property Code As Integer
    Public ReadOnly Property Name As String
    Public ReadOnly Property Label As String
    Public ReadOnly Property DisplayInfo As String
    Public ReadOnly Property IsHidden As Boolean

    Public ReadOnly Property DisplayName As String
        Get
            Dim sb As New Text.StringBuilder
            ' Code 2 with name "Report" gives "2 - Report"; the code -1 used for "not specified"
            ' prints the name alone.
            If Me.Code > -1 Then
                sb.Append(Me.Code)
                sb.Append(" - ")
            End If
            sb.Append(Me.Name)
            Return sb.ToString
        End Get
    End Property

End Class
