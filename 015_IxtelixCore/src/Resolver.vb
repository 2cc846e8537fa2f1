Imports System.IO
Imports System.Reflection

Public Module Resolver

    Private IsResolveEventAdded As Boolean = False
    Private executingAssemblies As Assembly

    ''' <summary>
    ''' Resolve
    ''' </summary>
    Public Sub AddResolveEventHandler(Optional execAssemblies As Assembly = Nothing)
        ' Only the first call registers the handler; the assembly passed to later calls is
        ' ignored.
        If Not IsResolveEventAdded Then
            executingAssemblies = execAssemblies
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveEventHandler
            IsResolveEventAdded = True
        End If
    End Sub

    ''' <summary>
    ''' Wird als Link zwischen Module und Hoster benötigt, wenn im Hoster-Setup die Module nicht hem Hoster zugeordnet sind bzw. nicht allgemein erkannt werden.
    ''' </summary>
    ''' <param name="sender">Absender</param>
    ''' <param name="args">Argumente</param>
    Private Function ResolveEventHandler(sender As Object, args As ResolveEventArgs) As Assembly
        ' With no assembly given, probing is based on the assembly that contains this module.
        If executingAssemblies Is Nothing Then
            executingAssemblies = Assembly.GetExecutingAssembly()
        End If

        Dim referenceAssemblies = executingAssemblies.GetReferencedAssemblies()
        Dim resolvedAssembly As Assembly = Nothing
        Dim currentPath = Path.GetDirectoryName(executingAssemblies.Location)

        For Each _assembly In referenceAssemblies
            ' Only the simple names are compared, so a request for any version or culture matches
            ' the reference.
            If GetAssemblyFileName(_assembly.FullName) = GetAssemblyFileName(args.Name) Then
                Dim assemblyPath = Path.Combine(currentPath, GetAssemblyFileName(args.Name))
                If File.Exists(assemblyPath) Then resolvedAssembly = [Assembly].LoadFrom(assemblyPath)
                Exit For
            End If
        Next

        ' Names that are not direct references are still loaded if a matching file sits in the
        ' same folder.
        If resolvedAssembly Is Nothing Then
            'Note if you run this code in Visual Studio it is important that you also check the solution config for the project. 
            'The "Output Path"-Option needs to point to the exact same directory as the currentPath variable in the code above. 
            'If it is pointing somewhere else like something in the obj dir you will get an exception that the referenced assembly was not found.

            Dim fullAssemblyPath As String = Path.Combine(currentPath, GetAssemblyFileName(args.Name))
            If File.Exists(fullAssemblyPath) Then resolvedAssembly = [Assembly].LoadFrom(fullAssemblyPath)
        End If

        ' Returning Nothing lets the runtime raise its usual load failure.
        Return resolvedAssembly
    End Function

    Private Function GetAssemblyFileName(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then
            Return Nothing
        End If

        Dim index As Integer = name.IndexOf(",", StringComparison.Ordinal)

        If index > -1 Then
            Return name.Substring(0, index) & ".dll"
        End If

        Return name & ".dll"
    End Function

End Module
