' Reads localized strings, integers and booleans from the GlobalStrings resource under this
' module's namespace in its own assembly, always for the current UI culture. Format fetches its
' template the same way, moves any DateTime argument into the current calendar's supported range,
' then formats with the current culture.
Imports System.Globalization

Friend Module ResMngr

#Disable Warning IDE1006 ' Benennungsstile
  Private s_resMgr As New System.Resources.ResourceManager(GetType(ResMngr).Namespace & ".GlobalStrings", GetType(ResMngr).Assembly)
#Enable Warning IDE1006 ' Benennungsstile

  Public ReadOnly Property Manager() As System.Resources.ResourceManager
    Get
      Return s_resMgr
    End Get
  End Property

  Public Function [Get](resourceName As String) As String
    Return s_resMgr.GetString(resourceName, System.Globalization.CultureInfo.CurrentUICulture)
  End Function

  Public Function [GetInt](resourceName As String) As Integer
    ' GetObject returns Object, which is converted to Integer on return, so a missing resource
    ' (Nothing) becomes 0; GetBool below turns it into False the same way.
    Return s_resMgr.GetObject(resourceName, System.Globalization.CultureInfo.CurrentUICulture)
  End Function

  Public Function GetBool(resourceName As String) As Boolean
    Return s_resMgr.GetObject(resourceName, System.Globalization.CultureInfo.CurrentUICulture)
  End Function

  Public Function Format(resourceName As String, ByVal ParamArray args As Object()) As String
    Dim resourceString As String = [Get](resourceName)

    If args Is Nothing Then
      Return resourceString
    End If

    Dim len As Integer = args.Length
    For i As Integer = 0 To len - 1

      ' Clamped values are written back into args, so an array passed directly as args is changed
      ' for the caller.
      If TypeOf args(i) Is DateTime Then
        Dim dt As DateTime = CType(args(i), DateTime)
        Dim cal As System.Globalization.Calendar = DateTimeFormatInfo.CurrentInfo.Calendar
        If DateTime.Compare(dt, cal.MaxSupportedDateTime) > 0 Then
          args(i) = cal.MaxSupportedDateTime
        ElseIf DateTime.Compare(dt, cal.MinSupportedDateTime) < 0 Then
          args(i) = cal.MinSupportedDateTime
        End If
      End If
    Next

    Return String.Format(CultureInfo.CurrentCulture, resourceString, args)
  End Function

End Module
