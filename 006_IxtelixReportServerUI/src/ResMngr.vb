Option Strict On
Option Explicit On

Imports System


'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
Friend Module ResMngr
    
    ''' <summary>
    ''' The base name resolves to "Ixtelix.ReportServer.UI.RptSrvUIStrings". If no matching
    ''' resources are embedded in this assembly, the first lookup throws
    ''' MissingManifestResourceException.
    ''' </summary>
    Private s_resMgr As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(String.Concat(GetType(ResMngr).Namespace, ".RptSrvUIStrings"), GetType(ResMngr).Assembly)
    
    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    Public ReadOnly Property Manager() As Global.System.Resources.ResourceManager
        Get
            Return s_resMgr
        End Get
    End Property
    
    '''<summary>
    '''  Returns a culture-dependent string specified by the message id.
    '''</summary>
    Public Function [Get](ByVal resourceName As String) As String
        ' Looks up with CurrentUICulture and falls back to neutral resources. An unknown key
        ' returns Nothing.
        Return ResMngr.Manager.GetString(resourceName, Global.System.Globalization.CultureInfo.CurrentUICulture)
    End Function
    
    '''<summary>
    '''  Returns a culture-dependent string specified by the message id.  The
    '''  string is assumed to represent an integer.
    '''</summary>
    Public Function GetInt(ByVal resourceName As String) As Integer
        ' A missing key yields 0. A string such as "5" converts to 5, and non-numeric text
        ' throws InvalidCastException.
        Return CType(ResMngr.Manager.GetObject(resourceName, Global.System.Globalization.CultureInfo.CurrentUICulture),Integer)
    End Function
    
    '''<summary>
    '''  Returns a culture-dependent string specified by the message id.  The
    '''  string is assumed to represent a boolean.
    '''</summary>
    Public Function GetBool(ByVal resourceName As String) As Boolean
        ' A missing key yields False.
        Return CType(ResMngr.Manager.GetObject(resourceName, Global.System.Globalization.CultureInfo.CurrentUICulture),Boolean)
    End Function
    
    '''<summary>
    '''  Returns a culture-dependent string specified by the message id, formatted with the given arguments.
    '''</summary>
    Public Function Format(ByVal resourceName As String, ByVal ParamArray args() As Object) As String
        Dim result As String = ResMngr.Get(resourceName)
        ' Without args, placeholders such as {0} are returned unchanged.
        If (args Is Nothing) Then
            Return result
        End If
        ' Dates outside the current calendar's supported range are clamped to its min or max
        ' so String.Format does not throw while formatting them. This writes into args, so an
        ' array the caller passed directly is changed.
        For i As Integer = 0 To args.Length - 1
            If (TypeOf (args(i)) Is Date) Then
                Dim dateToTest As Date = CType(args(i),Date)
                Dim currentCalendar As Global.System.Globalization.Calendar = Global.System.Globalization.DateTimeFormatInfo.CurrentInfo.Calendar
                If (dateToTest > currentCalendar.MaxSupportedDateTime) Then
                    args(i) = currentCalendar.MaxSupportedDateTime
                ElseIf (dateToTest < currentCalendar.MinSupportedDateTime) Then
                    args(i) = currentCalendar.MinSupportedDateTime
                End If
            End If
        Next
        ' Formats with CurrentCulture, whereas the lookup used CurrentUICulture.
        Return String.Format(Global.System.Globalization.CultureInfo.CurrentCulture, result, args)
    End Function
End Module
