' Resolves localized strings, integers and booleans either through ResourceManagers that are
' created once and cached, or, for a type named ResMngr, through that type's own static Get,
' GetInt and GetBool methods called by reflection. Each Type-based overload validates its
' arguments, picks one of these two routes, and then the ResourceManager overload does the lookup
' for the current UI culture. Format resolves a template, clamps any dates to the calendar's range
' and formats it with the current culture.
Imports System.Reflection
Imports System.Resources

Public NotInheritable Class SRHelper

#Disable Warning IDE1006 ' Benennungsstile
  Private Sub New()
  End Sub
#Enable Warning IDE1006 ' Benennungsstile

  ''' <summary>
  ''' Public and Shared only, so the reflective calls find ResMngr's public module members, which
  ''' are shared.
  ''' </summary>
  Private Const GetBindingFlags As BindingFlags = BindingFlags.Public Or BindingFlags.[Static]
  ''' <summary>
  ''' One cache for both GetRm overloads: keys are base names or type full names. A base name equal
  ''' to a type's full name gets whichever manager was stored first, and a later call with the same
  ''' base name but another assembly still gets the first manager.
  ''' </summary>
  Private Shared rmList As New Dictionary(Of String, ResourceManager)

  Public Shared Function GetRm(baseName As String, assembly As Assembly) As System.Resources.ResourceManager
    If String.IsNullOrWhiteSpace(baseName) Then
      Throw New ArgumentNullException(NameOf(baseName))
    End If

    If assembly Is Nothing Then
      Throw New ArgumentNullException(NameOf(assembly))
    End If

    ' The lock makes check-and-add atomic, so concurrent callers for one key share a single
    ' ResourceManager instance.
    SyncLock rmList
      If rmList.ContainsKey(baseName) = False Then
        rmList.Add(baseName, New ResourceManager(baseName, assembly))
      End If
      Return rmList(baseName)
    End SyncLock
  End Function

  Public Shared Function GetRm(type As Type) As System.Resources.ResourceManager
    If type Is Nothing Then
      Throw New ArgumentNullException(NameOf(type))
    End If
    SyncLock rmList
      If rmList.ContainsKey(type.FullName) = False Then
        ' This ResourceManager constructor takes its base name from the type's full name and its
        ' assembly from the type.
        rmList.Add(type.FullName, New ResourceManager(type))
      End If
      Return rmList(type.FullName)
    End SyncLock
  End Function

  Private Shared Function GetMethod(type As Type, methodName As String) As MethodInfo
    If type Is Nothing Then
      Throw New ArgumentNullException(NameOf(type))
    End If

    If String.IsNullOrWhiteSpace(methodName) Then
      Throw New ArgumentNullException(NameOf(methodName))
    End If

    Return type.GetMethod(methodName, GetBindingFlags)
  End Function

  Public Shared Function [Get](type As Type, resourceName As String) As String
    If type Is Nothing Then
      Throw New ArgumentNullException(NameOf(type))
    End If
    If String.IsNullOrWhiteSpace(resourceName) Then
      Throw New ArgumentNullException(NameOf(resourceName))
    End If

    Dim str As String = ""
    Try
      ' The match is case-insensitive and uses only the simple name. For example, GetType(ResMngr)
      ' is routed to ResMngr.Get, which reads GlobalStrings and not a resource named after the
      ' type.
      If type.Name.Equals("ResMngr", StringComparison.OrdinalIgnoreCase) = True Then
        Return CType(GetMethod(type, "Get").Invoke(Nothing, New Object() {resourceName}), String)
      Else
        str = SRHelper.[Get](GetRm(type), resourceName)
      End If
    Catch ex As Exception
      Throw
    End Try
    Return str
  End Function

  Public Shared Function [Get](rm As System.Resources.ResourceManager, resourceName As String) As String
    If rm Is Nothing Then
      Throw New ArgumentNullException(NameOf(rm))
    End If
    If String.IsNullOrWhiteSpace(resourceName) Then
      Throw New ArgumentNullException(NameOf(resourceName))
    End If
    ' GetString gives Nothing when the key is missing, so callers of Get can receive Nothing.
    Return rm.GetString(resourceName, System.Globalization.CultureInfo.CurrentUICulture)
  End Function

  Public Shared Function GetInt(type As Type, resourceName As String) As Integer
    If type Is Nothing Then
      Throw New ArgumentNullException(NameOf(type))
    End If
    If String.IsNullOrWhiteSpace(resourceName) Then
      Throw New ArgumentNullException(NameOf(resourceName))
    End If


    Try
      If type.Name.Equals("ResMngr", StringComparison.OrdinalIgnoreCase) = True Then
        Return CType(GetMethod(type, "GetInt").Invoke(Nothing, New Object() {resourceName}), Integer)
      Else
        Return GetInt(GetRm(type), resourceName)
      End If
    Catch ex As Exception
      Throw
    End Try
  End Function

  Public Shared Function GetInt(rm As System.Resources.ResourceManager, resourceName As String) As Integer
    If rm Is Nothing Then
      Throw New ArgumentNullException(NameOf(rm))
    End If
    If String.IsNullOrWhiteSpace(resourceName) Then
      Throw New ArgumentNullException(NameOf(resourceName))
    End If
    ' The Object from GetObject is converted on return; a missing key (Nothing) becomes 0 here and
    ' False in GetBool.
    Return rm.GetObject(resourceName, System.Globalization.CultureInfo.CurrentUICulture)
  End Function

  Public Shared Function GetBool(type As Type, resourceName As String) As Boolean
    If type Is Nothing Then
      Throw New ArgumentNullException(NameOf(type))
    End If
    If String.IsNullOrWhiteSpace(resourceName) Then
      Throw New ArgumentNullException(NameOf(resourceName))
    End If


    Try
      If type.Name.Equals("ResMngr", StringComparison.OrdinalIgnoreCase) = True Then
        Return CType(GetMethod(type, "GetBool").Invoke(Nothing, New Object() {resourceName}), Boolean)
      Else
        Return GetBool(GetRm(type), resourceName)
      End If

    Catch ex As Exception
      Throw
    End Try
  End Function

  Public Shared Function GetBool(rm As System.Resources.ResourceManager, resourceName As String) As Boolean
    If rm Is Nothing Then
      Throw New ArgumentNullException(NameOf(rm))
    End If
    If String.IsNullOrWhiteSpace(resourceName) Then
      Throw New ArgumentNullException(NameOf(resourceName))
    End If
    Return rm.GetObject(resourceName, System.Globalization.CultureInfo.CurrentUICulture)
  End Function

  ''' <summary>
  ''' Unlike Get, GetInt and GetBool, this overload never takes the ResMngr reflection route; a
  ''' ResMngr type goes through GetRm(type) as well.
  ''' </summary>
  Public Shared Function Format(type As Type, resourceName As String, ByVal ParamArray args As Object()) As String
    If type Is Nothing Then
      Throw New ArgumentNullException(NameOf(type))
    End If
    If String.IsNullOrWhiteSpace(resourceName) Then
      Throw New ArgumentNullException(NameOf(resourceName))
    End If
    Return Format(GetRm(type), resourceName, args)
  End Function

  Public Shared Function Format(rm As System.Resources.ResourceManager, resourceName As String, ByVal ParamArray args As Object()) As String
    If rm Is Nothing Then
      Throw New ArgumentNullException(NameOf(rm))
    End If
    If String.IsNullOrWhiteSpace(resourceName) Then
      Throw New ArgumentNullException(NameOf(resourceName))
    End If

    Dim resourceString As String = [Get](rm, resourceName)

    ' With no argument array, the template is returned unformatted, including any placeholders it
    ' contains.
    If args Is Nothing Then
      Return resourceString
    End If

    Dim len As Integer = args.Length
    ' For example, a DateTime later than the current calendar's MaxSupportedDateTime is replaced
    ' by that maximum before formatting; the replacement is stored in the caller's args array.
    For i As Integer = 0 To len - 1

      If TypeOf args(i) Is DateTime Then
        Dim dt As DateTime = CType(args(i), DateTime)
        Dim cal As System.Globalization.Calendar = System.Globalization.DateTimeFormatInfo.CurrentInfo.Calendar
        If DateTime.Compare(dt, cal.MaxSupportedDateTime) > 0 Then
          args(i) = cal.MaxSupportedDateTime
        ElseIf DateTime.Compare(dt, cal.MinSupportedDateTime) < 0 Then
          args(i) = cal.MinSupportedDateTime
        End If
      End If
    Next

    Return String.Format(System.Globalization.CultureInfo.CurrentCulture, resourceString, args)
  End Function
End Class
