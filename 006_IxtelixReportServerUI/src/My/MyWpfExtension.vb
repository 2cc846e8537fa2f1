' Supplies the My.Application, My.Computer, My.User, My.Log and My.Windows entries for this WPF
' project, and is compiled only when _MyType is not "Empty". Computer, User, Log and Windows each
' come from a ThreadSafeObjectProvider, which hands out one lazily created instance per thread.
' My.Windows is served by the nested MyWindows class. Through its MyGroupCollection attribute, the
' VB compiler generates a property for each Window type in the project. Reading such a property
' calls Create__Instance__, and assigning Nothing to it calls Dispose__Instance__.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF
    '''  projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Returns the Application object for the current application
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Global.Ixtelix.ReportServer.UI.Application
            Get
                ' The cast throws if the running WPF Application is not this project's Application
                ' class.
                Return CType(System.Windows.Application.Current, Global.Ixtelix.ReportServer.UI.Application)
            End Get
        End Property
        ''' <summary>
        ''' Each thread gets its own Computer object, created on its first access.
        ''' </summary>
        Private ReadOnly s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        Private ReadOnly s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        Private ReadOnly s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Returns the Application Log.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        Private ReadOnly s_Windows As New ThreadSafeObjectProvider(Of MyWindows)()
        ''' <summary>
        ''' Provides access to WPF windows defined in this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' The attribute names Create__Instance__ and Dispose__Instance__ as the create and dispose
        ''' hooks for every System.Windows.Window type, and the compiler uses them for the generated
        ''' My.Windows properties.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' Because the field is ThreadStatic, each thread keeps its own table of window types
            ''' whose construction has started.
            ''' </summary>
            <Global.System.ThreadStaticAttribute()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                ' A non-Nothing backing field is returned as is, so repeated reads of My.Windows.X
                ' give the same window.
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' The check throws if the same window type is requested again while it is
                        ' recorded as being created on this thread, which stops a window
                        ' constructor from recursively constructing itself through My.Windows.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If
                    ' The type is recorded before New T() runs, so the check above can see a
                    ' nested request for the same type made from inside the constructor.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Return New T()
                Else
                    Return instance
                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' Clearing the ByRef backing field makes the next My.Windows access construct a
                ' fresh window.
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
            End Sub
            ''' <summary>
            ''' These overrides only forward to the base class. The EditorBrowsable Never attribute
            ''' keeps them out of IntelliSense on My.Windows.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function
        End Class

    End Module
End Namespace

#End If
