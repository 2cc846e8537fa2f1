Imports System
Imports System.Globalization
Imports System.Resources

Friend Module ResMngr

    ' Define the singleton instance of the resource manager
    Private s_resMgr As New ResourceManager(GetType(ResMngr).Namespace + ".SqlStrings", GetType(ResMngr).Assembly)

    ' Expose the resource manager instance publicly if other code wants to poke around in it
    Public ReadOnly Property Manager As ResourceManager
        Get
            Return s_resMgr
        End Get
    End Property

    ''' <summary>
    ''' Centralized uniform resource access and formatting
    ''' </summary>
    Public Function [Get](ByVal resourceName As String) As String
        ' GetString falls back through parent cultures to the neutral resources and returns
        ' Nothing when the name exists nowhere.
        Return s_resMgr.GetString(resourceName, CultureInfo.CurrentUICulture)
    End Function

    ''' <summary>
    ''' Centralized uniform resource access and formatting
    ''' </summary>
    Public Function GetInt(ByVal resourceName As String) As Integer
        ' A missing resource yields Nothing, which CInt turns into 0. A string value such as
        ' "12" is converted as well.
        Return CInt(s_resMgr.GetObject(resourceName, CultureInfo.CurrentUICulture))
    End Function

    ''' <summary>
    ''' Centralized uniform resource access and formatting
    ''' </summary>
    Public Function GetBool(ByVal resourceName As String) As Boolean
        ' A missing resource yields Nothing, which CBool turns into False.
        Return CBool(s_resMgr.GetObject(resourceName, CultureInfo.CurrentUICulture))
    End Function

    ''' <summary>
    ''' Centralized uniform resource access and formatting
    ''' </summary>
    Public Function Format(ByVal resourceName As String, ByVal ParamArray args() As Object) As String
        Dim resourceValue As String = ResMngr.[Get](resourceName)

        If args Is Nothing Then
            Return resourceValue
        Else
            For i As Integer = 0 To args.Length - 1
                ' Dates outside the current calendar's supported range are clamped to that
                ' range before formatting. This changes the caller's array when one is passed
                ' directly.
                If TypeOf args(i) Is DateTime Then
                    Dim d As DateTime = CDate(args(i))
                    Dim calendar As Calendar = DateTimeFormatInfo.CurrentInfo.Calendar

                    If d > calendar.MaxSupportedDateTime Then
                        args(i) = calendar.MaxSupportedDateTime
                    ElseIf d < calendar.MinSupportedDateTime Then
                        args(i) = calendar.MinSupportedDateTime
                    End If
                End If
            Next
            ' Values are formatted with CurrentCulture, while the text is looked up with
            ' CurrentUICulture.
            Return String.Format(CultureInfo.CurrentCulture, resourceValue, args)
        End If
    End Function

End Module
