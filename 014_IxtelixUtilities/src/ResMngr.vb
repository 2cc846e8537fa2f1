' Looks up localized strings and values from the GlobalStrings resources in this assembly's
' namespace, always using the current UI culture. Typed getters convert the stored object to
' Integer or Boolean. Format combines a string lookup with culture-aware String.Format.
Imports System.Globalization
Imports System.Resources

'''<summary>
''' Helper to access localized resources
''' </summary>
Friend Module ResMngr

    ''' <summary>
    ''' A single shared manager is created once for the module. The base name is built from the
    ''' module's namespace plus ".GlobalStrings", so the resource file must sit under that name in
    ''' the same assembly.
    ''' </summary>
    Private s_resMgr As ResourceManager = New ResourceManager(GetType(ResMngr).Namespace + ".GlobalStrings", GetType(ResMngr).Assembly)

    Public ReadOnly Property Manager() As ResourceManager
        Get
            Return ResMngr.s_resMgr
        End Get
    End Property

    ''' <summary>
    ''' Category texts; the attributes take their names through NameOf as resource keys.
    ''' </summary>
    Public ReadOnly Property CategoryPresentation() As String
        Get
            Return ResMngr.[Get](NameOf(CategoryPresentation))
        End Get
    End Property

    Public ReadOnly Property CatData() As String
        Get
            Return ResMngr.[Get](NameOf(CatData))
        End Get
    End Property

    Public Function [Get](resourceName As String) As String
        ' Uses CurrentUICulture so that changing the thread's UI culture switches the language of
        ' later lookups. ResourceManager.GetString returns Nothing for an unknown key.
        Return ResMngr.s_resMgr.GetString(resourceName, CultureInfo.CurrentUICulture)
    End Function

    Public Function GetInt(resourceName As String) As Integer
        ' If the key is missing, CType of Nothing gives 0; the Boolean variant below gives False
        ' in the same case.
        Return CType(ResMngr.s_resMgr.[GetObject](resourceName, CultureInfo.CurrentUICulture), Integer)
    End Function

    Public Function [GetBool](resourceName As String) As Boolean
        Return CType(ResMngr.s_resMgr.[GetObject](resourceName, CultureInfo.CurrentUICulture), Boolean)
    End Function

    ''' <summary>
    ''' The text is looked up in the UI culture but the arguments are formatted with CurrentCulture.
    ''' If args is Nothing, the raw resource text is returned unformatted, with its placeholders
    ''' intact.
    ''' </summary>
    Public Function Format(resourceName As String, ParamArray args As Object()) As String
        Dim text As String = ResMngr.[Get](resourceName)

        If (args Is Nothing) Then
            Return text
        End If

        For i As Integer = 0 To args.Length - 1
            Dim obj As Object = args(i)
            ' DateTime arguments are clamped into the range the current culture's calendar
            ' supports, so formatting does not throw for dates that calendar cannot represent. The
            ' clamped value is written back into args, which is the caller's array when an array
            ' is passed directly.
            If TypeOf obj Is DateTime Then

                Dim castArg As DateTime = CType(obj, DateTime)
                Dim cal As Calendar = DateTimeFormatInfo.CurrentInfo.Calendar
                If (castArg > cal.MaxSupportedDateTime) Then

                    args(i) = cal.MaxSupportedDateTime

                ElseIf (castArg < cal.MinSupportedDateTime) Then

                    args(i) = cal.MinSupportedDateTime

                End If

            End If
        Next

        Return [String].Format(CultureInfo.CurrentCulture, text, args)

    End Function

End Module
