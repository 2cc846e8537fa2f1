' Shared helpers for a database export/import tool. They cover a lazily created logger, version
' and environment text, per-run temp folders, and console or dialog messages gated by a silent
' flag and by flags on ArgumentsExtension. They also escape and split pipe-delimited text lines,
' build SQL fragments, map type ids through DatabaseInfo and the singleton's DBInfo, and colour
' WPF labels. The only state the class keeps is the logger; message methods also read and set the
' shared flags on ArgumentsExtension, so the first ShowError call decides whether later errors are
' shown at all.
Imports System.Data.Odbc
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Ixtelix.Core
Imports Ixtelix.Data.Info
Imports Ixtelix.Core.Logging

''' <summary>
''' Every member is Shared, so callers use the class directly without creating an instance.
''' </summary>
Friend Class Utils

#Region "Properties..."

    ''' <summary>
    ''' Filled on first use by InitLog; callers should read it through the Log property so the
    ''' logger is created before use.
    ''' </summary>
    Private Shared _Log As SimpleLogger

    ''' <summary>
    ''' True where WPF is installed (Windows). Under Mono it is not: there the export and import run
    ''' without the wait cursor.
    ''' </summary>
    Friend Shared ReadOnly HasWpf As Boolean = Type.GetType("System.Windows.Input.Mouse, PresentationCore, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35") IsNot Nothing

#End Region

#Region "Init..."

    Public Shared ReadOnly Property Log() As SimpleLogger
        Get
            ' Each read of Log calls InitLog, which does nothing after the first call because _Log
            ' is then set.
            InitLog()
            Return _Log
        End Get
    End Property

    Public Shared Sub InitLog()
        If _Log Is Nothing Then
            ' The first access also deletes the existing log, so each process starts with an empty
            ' log; this happens once, because later calls see _Log already set.
            _Log = SimpleLogger.Log
            _Log.DeleteLog()
        End If
    End Sub

    Public Overloads Shared Function Version() As String
        Dim strVersion As String = GetExeVersion()
        Dim info As New ApplicationServices.AssemblyInfo(Assembly.GetExecutingAssembly)
        Dim str As New Text.StringBuilder
        str.Append(info.CompanyName)
        str.Append(" ")
        str.AppendLine(info.ProductName)
        str.Append("Version ")
        str.AppendLine(strVersion)
        str.Append(info.Copyright)
        Return str.ToString
    End Function

    Public Shared Function GetIxtelixTempDir() As String
        ' A random folder name is appended under an IxtelixTemp folder, so every call returns a
        ' new, distinct directory. CreateDirectory also creates the IxtelixTemp parent when it is
        ' missing.
        Dim path As String = IO.Path.Combine(UtilsFile.GetTempPath, "IxtelixTemp", IO.Path.GetRandomFileName)
        If Not Directory.Exists(path) Then
            Directory.CreateDirectory(path)
        End If
        Return path
    End Function

#End Region

#Region "Methods..."

    ''' <summary>
    ''' Prints a banner to the console, then returns True when today is on or past the fixed cutoff
    ''' day.
    ''' </summary>
    Public Shared Function TimeBomb() As Boolean
        Console.WriteLine("Special Demoversion for testing!")
        Dim msg As String = "Ixtelix AG Providing Solutions"

        Console.WriteLine(String.Format("Copyright (©) {0} Ixtelix AG. All rights reserved.", GetYear))
        Console.WriteLine(msg)
        Console.WriteLine()

        Dim clientTime As DateTime = DateTime.Now
        ' DateDiff gives the cutoff minus now in days, so a result of zero or less means the
        ' current day has reached the cutoff.
        Return DateDiff(DateInterval.Day, clientTime, #6/30/2021#) <= 0
    End Function

    Public Shared Sub MessageError(sms As String, silent As Boolean)
        ' The error dialog is shown only when not silent; under Mono it should not be reached,
        ' because there is no WPF.
        If Not silent Then
            System.Windows.MessageBox.Show(sms, "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        End If
    End Sub

    Public Shared Sub ShowError(sms As String, silent As Boolean)
        Try
            ' Only the first error passes this check: the Finally block always sets CloseLibrary
            ' to True, so later calls neither print nor show anything.
            If Not ArgumentsExtension.CloseLibrary Then
                Console.WriteLine(sms)
                MessageError(sms, silent)
                ArgumentsExtension.CloseConsole(silent)
            End If
        Catch ex As Exception
            ' A failure while printing, showing or closing is logged rather than rethrown, and
            ' CloseLibrary is still set.
            Log.[Error](ex)
        Finally
            ArgumentsExtension.CloseLibrary = True
        End Try
    End Sub

    ''' <summary>
    ''' Builds the FROM target for a query, putting the table name in brackets and appending the
    ''' filter exactly as given. For example, TableName "Orders" with Where "Id &gt; 5" gives
    ''' "[Orders] WHERE Id &gt; 5".
    ''' </summary>
    Public Overloads Shared Function GetClausule(ByVal table As TableInfo) As String
        Dim Clausule As String = String.Empty
        If Not String.IsNullOrEmpty(table.Where) Then
            Clausule = String.Format("[{0}] WHERE {1}", table.TableName, table.Where)
        Else
            Clausule = String.Format("[{0}]", table.TableName)
        End If
        Return Clausule
    End Function

    Public Overloads Shared Function ExistArgsDupplicates(ByVal clArgs As List(Of String)) As Boolean
        ' Counts the distinct values that occur more than once, and VB treats any non-zero count
        ' as True. For example, {"a","b","a"} yields {"a"}, a count of 1, so the result is True.
        ' Each element is compared against the whole list, so the cost grows with the square of
        ' the list length.
        If clArgs.Where(Function(x) clArgs.Where(Function(y) x = y).Count > 1).Distinct().Count Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overloads Shared Function GetArgsDuplicates(ByVal clArgs As List(Of String)) As List(Of String)
        ' Returns each duplicated value once, in the order of its first appearance; comparison is
        ' the ordinary, case-sensitive string equality.
        Return clArgs.Where(Function(x) clArgs.Where(Function(y) x = y).Count > 1).Distinct().ToList
    End Function
    Public Shared Function ConvertIfBooleanToString(info As String) As String
        ' Only the exact texts "True" and "False" match, because Equals is case-sensitive here.
        ' They become "1" and "0"; any other text, including "true", is returned unchanged.
        If info.Equals(Boolean.TrueString) Or info.Equals(Boolean.FalseString) Then
            info = Convert.ToInt32(Convert.ToBoolean(info)).ToString
        End If
        Return info
    End Function

    Public Shared Function FormatingDelimiters(text As String) As String
        If text.Contains("|") Then
            ' Each pipe becomes the literal text <\d>, so a value holding a pipe does not add a
            ' field when the line is later split on "|" by ConvertStringToArray.
            text = text.Replace("|", "<\d>")
        End If
        Return text
    End Function

    Public Shared Function FormatingLineBreakText(text As String) As String
        ' CRLF pairs must be replaced before lone LF and CR. Otherwise "a\r\nb" would come out as
        ' "a<\r><\n>b" instead of the single token "a<\r\n>b".
        If text.Contains(Chr(13) & Chr(10)) Then
            text = text.Replace(Chr(13) & Chr(10), "<\r\n>")
        End If
        If text.Contains(Chr(10)) Then
            text = text.Replace(Chr(10), "<\n>")
        End If
        If text.Contains(Chr(13)) Then
            text = text.Replace(Chr(13), "<\r>")
        End If
        Return text
    End Function

    Public Shared Function ConvertStringToArray(text As String) As List(Of String)
        ' No trimming happens here, and a trailing pipe produces an empty last element;
        ' RemoveLastCharIfSeparator can strip that pipe first.
        Return text.Split("|"c).ToList
    End Function

    Public Overloads Shared Function ConvertStringToListString(text As String, separator As Char) As List(Of String)
        ' Each piece is trimmed, so "a, b" split on ',' gives {"a","b"}.
        Return ConvertArrayToListString(New ArrayList(text.Split(separator)))
    End Function

    Public Shared Function ConvertArrayToListString(list As ArrayList) As List(Of String)
        Dim strs As New List(Of String)
        For i As Integer = 0 To list.Count - 1
            ' ToString is called on every item, so a Nothing entry in the ArrayList throws.
            strs.Add(list.Item(i).ToString.Trim())
        Next
        Return strs
    End Function

    Public Shared Function ConvertListStringToTableInfo(list As List(Of String)) As TableInfoCollection
        Dim tabels As New TableInfoCollection
        For i As Integer = 0 To list.Count - 1
            ' Only the name is set; Where and the other TableInfo values keep their defaults, so
            ' GetClausule would give just the bracketed name.
            tabels.Add(New TableInfo() With {.TableName = list(i)})
        Next
        Return tabels
    End Function

    Public Shared Function ConvertTableInfoToListString(list As TableInfoCollection) As List(Of String)
        Dim strs As New List(Of String)
        For i As Integer = 0 To list.Count - 1
            strs.Add(list(i).TableName)
        Next
        Return strs
    End Function

    Public Shared Function ConvertListToString(list As List(Of String), separator As String) As String
        Return String.Join(separator, list.ToArray())
    End Function

    Public Shared Function ConvertMatrixToString(matrix As List(Of List(Of String))) As String
        Dim str As String = String.Empty
        For Each list As List(Of String) In matrix
            ' Row cells are joined with no separator, and each row ends with CRLF, including the
            ' last row.
            str += Utils.ConvertListToString(list, "") + vbCrLf
        Next
        Return str
    End Function

    Public Shared Function DateFormat() As String
        ' Month and day are not zero-padded, so single-digit months and days appear as one digit
        ' in the year_month_day text.
        Return String.Format("{0}_{1}_{2}", DateTime.Today.Year, DateTime.Today.Month, DateTime.Today.Day)
    End Function

#Region "Progress Bar..."

    Public Shared Sub SetProgressBarValue(ByVal pb As ProgressBar, value As Double)
        ' WPF coerces Value into the current Minimum to Maximum range, so set the range before the
        ' value.
        pb.Value = value
    End Sub

    Public Shared Sub SetProgressBarMinimum(ByVal pb As ProgressBar, value As Double)
        pb.Minimum = value
    End Sub

    Public Shared Sub SetProgressBarMaximum(ByVal pb As ProgressBar, value As Double)
        pb.Maximum = value
    End Sub

#End Region

#Region "Label..."
    Public Shared Sub SetLabelValue(ByVal label As Label, value As String)
        label.Content = value
    End Sub

    Public Overloads Shared Sub SetTextBoxValue(ByVal textBox As TextBox, value As String)
        textBox.Text = value
    End Sub

    ''' <summary>
    ''' Maps a counter to progressively lighter greys, ending at white for values above 18. For
    ''' example, a value of 7 selects #4c4c4c. The checks use strict bounds, and the last matching
    ''' range wins.
    ''' </summary>
    Public Shared Sub ChangeLabelColorFast(lb As Label, value As Integer)
        If value > 0 And value < 5 Then
            lb.Foreground = New SolidColorBrush(HexToRbgNew("#2e2e2e"))
        End If
        If value > 5 And value < 8 Then
            lb.Foreground = New SolidColorBrush(HexToRbgNew("#4c4c4c"))
        End If
        If value > 8 And value < 10 Then
            lb.Foreground = New SolidColorBrush(HexToRbgNew("#6d6d6d"))
        End If
        If value > 10 And value < 13 Then
            lb.Foreground = New SolidColorBrush(HexToRbgNew("#8f8f8f"))
        End If
        If value > 13 And value < 15 Then
            lb.Foreground = New SolidColorBrush(HexToRbgNew("#b3b3b3"))
        End If
        If value > 15 And value < 18 Then
            lb.Foreground = New SolidColorBrush(HexToRbgNew("#d8d8d8"))
        End If
        If value > 18 Then
            lb.Foreground = New SolidColorBrush(HexToRbgNew("#ffffff"))
        End If
    End Sub

    ''' <summary>
    ''' Works like ChangeLabelColorFast with ranges ten times wider; for example, a value of 35
    ''' selects #8f8f8f.
    ''' </summary>
    Public Shared Sub ChangeLabelColor(lb As Label, value As Integer)
        If value > 0 And value < 10 Then
            lb.Foreground = New SolidColorBrush(HexToRbgNew("#2e2e2e"))
        End If
        If value > 10 And value < 20 Then
            lb.Foreground = New SolidColorBrush(HexToRbgNew("#4c4c4c"))
        End If
        If value > 20 And value < 30 Then
            lb.Foreground = New SolidColorBrush(HexToRbgNew("#6d6d6d"))
        End If
        If value > 30 And value < 40 Then
            lb.Foreground = New SolidColorBrush(HexToRbgNew("#8f8f8f"))
        End If
        If value > 40 And value < 50 Then
            lb.Foreground = New SolidColorBrush(HexToRbgNew("#b3b3b3"))
        End If
        If value > 50 And value < 60 Then
            lb.Foreground = New SolidColorBrush(HexToRbgNew("#d8d8d8"))
        End If
        If value > 60 Then
            lb.Foreground = New SolidColorBrush(HexToRbgNew("#ffffff"))
        End If
    End Sub

    Public Shared Sub LbChangeColorToLead(lb As Label)
        lb.Foreground = New SolidColorBrush(HexToRbgNew("#2e2e2e"))
    End Sub

    Public Shared Sub LbChangeColorToWhite(lb As Label)
        lb.Foreground = New SolidColorBrush(HexToRbgNew("#ffffff"))
    End Sub

    ''' <summary>
    ''' Expects at least six hex digits after an optional #. Each pair is prefixed with &amp;H and
    ''' converted by VB to a byte in FromRgb. For example, "#2e2e2e" gives 46 for each channel.
    ''' Fewer than six digits make Substring throw.
    ''' </summary>
    Public Shared Function HexToRbgNew(Hex As String) As System.Windows.Media.Color
        ' Remove pundnt char if exist
        Hex = Replace(Hex, "#", "")

        ' Get RGB code from hex
        Dim R = "&H" & Hex.Substring(0, 2)
        ' Remove red hex code from hex string
        Hex = Replace(Hex, R.Substring(2), "", 1, 1)

        ' Get GREEN RGB code
        Dim G = "&H" & Hex.Substring(0, 2)
        ' Remove green hex code from hex string
        Hex = Replace(Hex, G.Substring(2), "", 1, 1)

        ' Get blue RGB code
        Dim B = "&H" & Hex.Substring(0, 2)
        ' Each Replace removes only the first occurrence of the pair just read, which is the
        ' leading pair, so the next Substring(0, 2) reads the following channel.
        Hex = Replace(Hex, B.Substring(2), "", 1, 1)
        ' Make RGB colour of your Values for form's Me.BackColor
        Return System.Windows.Media.Color.FromRgb(R, G, B)
    End Function

#End Region

    ''' <summary>
    ''' Produces a Unicode SQL string literal with single quotes doubled, so "it's" becomes
    ''' N'it''s'. The exact text "NULL" is turned into the empty literal N'', not into SQL NULL.
    ''' </summary>
    Public Shared Function ValidateVarchar(dataStr As String) As String
        If Not dataStr.Equals("NULL") Then
            dataStr = String.Format("N'{0}'", dataStr.Replace("'", "''"))
        Else
            dataStr = "N''"
        End If
        Return dataStr
    End Function

    Public Shared Function PrintMatrix(matrix As List(Of List(Of String))) As String
        Dim str As String = String.Empty
        For Each list As List(Of String) In matrix
            ' Unlike ConvertMatrixToString, cells here are separated by commas; each row ends with
            ' a line break.
            str += String.Join(",", list.ToArray) + vbNewLine
        Next
        Return str
    End Function

    Public Shared Function RemoveLastCharIfSeparator(ByVal line As String) As String
        ' Nothing, empty or whitespace-only text is returned as is, which also keeps Last from
        ' throwing on an empty string.
        If String.IsNullOrWhiteSpace(line) Then
            Return line
        End If
        ' At most one trailing pipe is removed: "a|b||" becomes "a|b|".
        If line.Last.Equals("|"c) Then
            line = line.Remove(line.Length - 1)
        End If
        Return line
    End Function

    Public Shared Function RemoveLastChar(ByVal value As String) As String
        ' Removes the last character without any check, so an empty string makes Remove throw and
        ' Nothing throws as well.
        Return value.Remove(value.Length - 1)
    End Function

    Public Shared Sub MessageInformation(sms As String, silent As Boolean)
        ' The dialog is suppressed when either ArgumentsExtension.SkipDialaog or the silent flag
        ' is set.
        If Not ArgumentsExtension.SkipDialaog AndAlso Not silent Then
            System.Windows.MessageBox.Show(sms, "Information", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
        End If
    End Sub

    Public Shared Function QuestionError(sms As String,
                                         title As String) As Boolean
        Console.WriteLine(sms)
        ' The message is always written to the console first. The result is True only when the
        ' user answers No, so callers treat True as a decision not to continue.
        Return (System.Windows.MessageBox.Show(sms,
                                               title,
                                               System.Windows.MessageBoxButton.YesNo,
                                               System.Windows.MessageBoxImage.Warning) = System.Windows.MessageBoxResult.No)
    End Function


    Public Shared Sub ShowInformation(sms As String, silent As Boolean)
        ' The console copy is framed by dashed lines and is printed even in silent runs.
        Console.WriteLine("-----------------------------------------------------------------------------------")
        Console.WriteLine(sms)
        Console.WriteLine("-----------------------------------------------------------------------------------")
        ' Checked here as well, so a silent run never compiles the WPF message (Mono has no WPF).
        If Not silent Then MessageInformation(sms, silent)
    End Sub

    Public Shared Function GetTimestamp() As String
        ' The format is sortable and uses no separators that are invalid in file names, which
        ' suits timestamped output names.
        Return DateTime.Now.ToString("yyyyMMdd_HHmmss")
    End Function

    Public Shared Function GetDatetime() As String
        ' "G" is the current culture's general date and long time pattern, so the text differs
        ' between machines.
        Return String.Format("{0}", DateTime.Now.ToString("G"))
    End Function

    Public Shared Function GetFlavour(flavour As Integer) As String
        Dim msg As String = String.Empty
        ' Turns the integer flavour code into a display name; any code outside the listed
        ' FlavourType values gives "Unknown".
        Select Case flavour
            Case FlavourType.Obolus
                msg = "Obolus"
            Case FlavourType.Columna
                msg = "Columna"
            Case FlavourType.Vastum
                msg = "Vastum"
            Case FlavourType.Sage50
                msg = "Sage 50"
            Case FlavourType.ReportServer
                msg = "Report Server"
            Case Else
                msg = "Unknown"
        End Select
        Return msg
    End Function

    Public Shared Function GetTypeDB(dbType As Integer) As String
        Dim msg As String = String.Empty
        ' Turns the integer database type into a display name, with "Unknown" for unlisted values.
        Select Case dbType
            Case DataBaseType.MSSqlServer
                msg = "MS SQL Server"
            Case DataBaseType.Sybase
                msg = "Sybase"
            Case DataBaseType.Postgress
                msg = "Postgress"
            Case Else
                msg = "Unknown"
        End Select
        Return msg
    End Function

    Public Shared Function GetExeVersion() As String
        ' Reads ProductVersion from the file of the executing assembly. One pass replaces each
        ' pair of spaces with a single space, so three spaces become two.
        Return FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).ProductVersion.Replace("  ", " ")
    End Function

    Public Shared Function GetExeName() As String
        ' Uses the main module of the running process, which is the host executable, not
        ' necessarily this assembly.
        Return UtilsFile.GetFileNameWithExtension(Process.GetCurrentProcess().MainModule.FileName)
    End Function

    Public Shared Function GetYear() As String
        Return DateTime.Now.Year.ToString()
    End Function

    Public Shared Function GetNameOfSystem() As String
        Return Environment.MachineName
    End Function

    Public Shared Function GetNameOfUser() As String
        Return Environment.UserName
    End Function

    Public Shared Function GetDataTypeToId(dataType As String, length As Integer, dbAppType As DBAppType) As AtDataType
        Return DatabaseInfo.GetDataTypeId(dataType, length, dbAppType)
    End Function

    Public Shared Function GetIdToDataType(id As AtDataType, dbAppType As DBAppType) As String
        Return DatabaseInfo.GetDataType(id, dbAppType)
    End Function

    Public Overloads Shared Function ConvertIdToOdbcType(id As AtDataType, silent As Boolean, dbAppType As DBAppType) As OdbcType
        ' The id is first turned into the database type name, and the provider then maps that name
        ' to its DbType. That value's text is parsed as an OdbcType member name or number.
        Dim dataType As String = DatabaseInfo.GetDataType(id, dbAppType)
        Dim odbType As OdbcType
        If Not [Enum].TryParse(CStr(SingletonPattern.GetInstance.DBInfo.GetProviderDbType(dataType)), odbType) Then
            ' On a failed parse the error goes through ShowError, and Nothing returns the enum's
            ' default value, zero; callers cannot tell this apart from a real zero.
            ShowError("DATE TYPE ERROR", silent)
            Return Nothing
        Else
            Return odbType
        End If
    End Function

    Public Overloads Shared Function ConvertIdToDotNetType(index As String, dbAppType As DBAppType) As Type
        ' DataTypeString parses the type from its string form. An Undefined type falls back to
        ' VarChar while keeping the parsed CharacterMax. ConvertIdToLength and ConvertIdToTypeName
        ' apply the same fallback.
        Dim dt As DataTypeString = New DataTypeString(index)
        If dt.IdDataType = AtDataType.Undefined Then
            dt = New DataTypeString(AtDataType.VarChar, dt.CharacterMax)
        End If
        Dim dataType As String = Ixtelix.Data.Info.DatabaseInfo.GetDataType(dt.IdDataType, dbAppType)
        ' The .NET type comes from the current provider in the singleton DBInfo, so the result
        ' depends on the database the singleton is set up for.
        Return SingletonPattern.GetInstance.DBInfo.GetProviderDotNetType(dataType)
    End Function

    Public Shared Function ConvertIdToLength(index As String) As Integer
        Dim dt As DataTypeString = New DataTypeString(index)
        If dt.IdDataType = AtDataType.Undefined Then
            dt = New DataTypeString(AtDataType.VarChar, dt.CharacterMax)
        End If
        ' The length is unchanged by the fallback, because the VarChar replacement is built from
        ' the same CharacterMax.
        Return dt.CharacterMax
    End Function
    Public Shared Function ConvertIdToTypeName(index As String, dbAppType As DBAppType) As String
        Dim dt As DataTypeString = New DataTypeString(index)
        If dt.IdDataType = AtDataType.Undefined Then
            dt = New DataTypeString(AtDataType.VarChar, dt.CharacterMax)
        End If
        ' For an undefined type, this returns the VarChar name of the given application type.
        Return Ixtelix.Data.Info.DatabaseInfo.GetDataType(dt.IdDataType, dbAppType)
    End Function

    Public Shared Function LogCatchToString(ex As Exception) As String
        Dim st As System.Diagnostics.StackTrace = New System.Diagnostics.StackTrace(ex, True)
        ' Only the last five characters of the stack trace text are kept; with file info, these
        ' are usually the line number at the end.
        Dim line As String = Right(st.ToString, 5)
        Dim methodString As String = String.Empty
        Dim index As Integer = 0
        For Each frame As System.Diagnostics.StackFrame In st.GetFrames()
            index = index + 1
            ' Frames are numbered from 1, innermost first, each showing the reflected type and
            ' method name on its own line.
            methodString += String.Format("{0} - {1} {2}{3}",
                                          index,
                                          frame.GetMethod.ReflectedType.ToString(),
                                          frame.GetMethod.Name,
                                          vbNewLine)
        Next
        Return String.Format("Line Error: {0}, {1} {2} Methods : {3}{4}",
                             line,
                             ex.Message,
                             vbNewLine,
                             vbNewLine,
                             methodString)
    End Function
#Region "Culture..."

    Friend Shared Function ConvertStringToDateTime(value As Object) As DateTime
        Dim resultFormatDateTime As DateTime = Nothing
        ' Tries the exact "dd.MM.yyyy HH:mm:ss.fff" form first, with Nothing meaning the current
        ' culture's format provider.
        If DateTime.TryParseExact(value.ToString,
                             "dd.MM.yyyy HH:mm:ss.fff",
                             Nothing,
                             DateTimeStyles.None,
                             resultFormatDateTime) Then
            Return resultFormatDateTime
        Else
            ' Any other text falls back to DateTime.Parse with current culture rules, which throws
            ' a FormatException when the text cannot be read as a date.
            Return DateTime.Parse(value.ToString)
        End If
    End Function

#End Region

#End Region

End Class
