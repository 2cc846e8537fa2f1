' Finds Window subclasses carrying an active RptButtonsSupportAttribute in the application's
' assemblies and in DLLs beside the executable, and exposes them as a cached, sorted WindowsList.
' GetWindowsList loads the extra assemblies, filters types with CheckBaseType and
' GetRptButtonsSupportAttribute, and orders the result with SortWindows. ThemeSelector swaps a
' single theme dictionary on an element or on the application, chosen by template name or by a Uri
' set through an attached property.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Reflection
Imports System.Windows

''' <summary>
''' Some helper functions for Ixtelix.ReportServer.UI
''' </summary>
Module RptHelpers
    Private WinList As List(Of WindowInfo)

    Public ReadOnly Property WindowsList As List(Of WindowInfo)
        Get
            ' Built once on first access and reused afterwards, so assemblies loaded later are not
            ' scanned.
            If WinList Is Nothing Then
                WinList = GetWindowsList()

            End If
            Return WinList
        End Get
    End Property

    Private Function GetWindowsList() As List(Of WindowInfo)
        ' Starts from the assemblies already in the application domain; DLLs found below are
        ' appended to this same list.
        Dim allAsm = AppDomain.CurrentDomain.GetAssemblies().ToList()
        Try
            ' Dynamic assemblies are skipped because reading Location on them throws
            ' NotSupportedException.
            Dim assemblies = (From itm In allAsm
                              Where Not itm.IsDynamic).Select(Function(itm) itm.Location).ToArray()
            ' Keeps only DLLs in the base directory whose path matches no loaded assembly,
            ' compared case-insensitively, so files already loaded are not loaded a second time.
            Dim dllFiles = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll").
                           Where(Function(r) Not assemblies.Contains(r, StringComparer.InvariantCultureIgnoreCase)).ToList()
            For Each dllFileName As String In dllFiles
                Try
                    ' A DLL that is not a loadable .NET assembly is traced and skipped; the
                    ' remaining files are still tried.
                    allAsm.Add(AppDomain.CurrentDomain.Load(AssemblyName.GetAssemblyName(dllFileName)))
                Catch ex As Exception
                    Trace.WriteLine(RptSrvUIStrings.ErrorWhenLoadingAssembly & ex.Message)
                End Try
            Next
        Catch ex As Exception
            Trace.WriteLine(RptSrvUIStrings.ErrorWhenLoadingAssembly & ex.Message)
        End Try

        Dim retWinList As New List(Of WindowInfo)
        For Each asm In allAsm
            Try
                ' If GetTypes throws ReflectionTypeLoadException, the catch below traces it
                ' and the scan goes on with the next assembly.
                Dim types = asm.GetTypes().Where(Function(type) CheckBaseType(type))
                For Each type In types
                    ' An error while reading one type's attribute drops only that type, not the
                    ' rest of the assembly.
                    Try
                        Dim buttonsSupportAttr = GetRptButtonsSupportAttribute(type)

                        ' Windows without the attribute, or whose attribute has IsActive false,
                        ' are left out.
                        If buttonsSupportAttr IsNot Nothing AndAlso buttonsSupportAttr.IsActive Then
                            retWinList.Add(New WindowInfo(type.Namespace, type.Name, buttonsSupportAttr.Title))
                        End If
                    Catch ex As Exception
                        Trace.WriteLine("Error in GetWindowsList: " & ex.Message)
                    End Try
                Next
            Catch ex As ReflectionTypeLoadException
                Trace.WriteLine("Error in GetWindowsList: " & ex.Message)
                If ex.LoaderExceptions IsNot Nothing Then
                    Trace.WriteLine("LoaderExceptions:")
                    For Each loaderException In ex.LoaderExceptions
                        Trace.WriteLine("  - " & loaderException.Message)
                    Next
                End If
            Catch ex As Exception
                Trace.WriteLine("Error in GetWindowsList: " & ex.Message & vbNewLine & ex.GetType.Name)
            End Try
        Next

        Return SortWindows(retWinList)

    End Function
    ''' <summary>
    ''' Gets the RptButtonsSupportAttribute associated with a type, if it exists.
    ''' </summary>
    ''' <param name="type">The type to get the RptButtonsSupportAttribute from.</param>
    ''' <returns>The RptButtonsSupportAttribute associated with the type, or Nothing if it doesn't exist.</returns>
    ''' <exception cref="ArgumentNullException">Thrown when type is Nothing.</exception>
    Private Function GetRptButtonsSupportAttribute(ByVal type As Type) As RptButtonsSupportAttribute
        If type Is Nothing Then
            Throw New ArgumentNullException("type")
        End If

        ' Inherited attributes count too because True is passed; when several are found, only the
        ' first is used.
        Return TryCast(type.GetCustomAttributes(GetType(RptButtonsSupportAttribute), True).FirstOrDefault(), RptButtonsSupportAttribute)
    End Function

    Private Function CheckBaseType(type As Type) As Boolean
        ' Walks up the base-type chain recursively until an ancestor is exactly Window; Window
        ' itself yields False. Example: A inherits B, B inherits Window: A's base B is not Window,
        ' so it recurses on B, whose base is Window, giving True.
        If type.BaseType IsNot Nothing Then
            If type.BaseType = GetType(Window) Then
                Return True
            Else
                Return CheckBaseType(type.BaseType)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reorders the given list in place and returns it: titled entries come first, sorted by Title,
    ''' then untitled ones sorted by ClassName. Example: (B, X), (blank, Y), (A, Z) become (A, Z),
    ''' (B, X), (blank, Y).
    ''' </summary>
    Private Function SortWindows(allWin As List(Of WindowInfo)) As List(Of WindowInfo)
        Dim noTitles As New List(Of WindowInfo)
        ' Iterates over a copy because items are removed from allWin inside the loop.
        For Each win In allWin.ToList()
            If String.IsNullOrWhiteSpace(win.Title) Then
                noTitles.Add(win)
                allWin.Remove(win)
            End If
        Next
        allWin.Sort(Function(a, b) (a.Title.CompareTo(b.Title)))
        noTitles.Sort(Function(a, b) (a.ClassName.CompareTo(b.ClassName)))

        allWin.AddRange(noTitles)
        Return allWin
    End Function

End Module

''' <summary>
''' Marker type: theme dictionaries are created as this class so ApplyTheme can find and remove
''' earlier themes by type without touching other merged dictionaries.
''' </summary>
Public Class ThemeResourceDictionary
    Inherits ResourceDictionary
End Class

''' <summary>
''' Setting the attached CurrentThemeDictionary property runs CurrentThemeDictionaryChanged, which
''' forwards the new Uri to an ApplyTheme overload.
''' </summary>
Public Class ThemeSelector
    Inherits DependencyObject
    ' PROPERTIES
    Public Shared ReadOnly CurrentThemeDictionaryProperty As DependencyProperty = DependencyProperty.RegisterAttached("CurrentThemeDictionary", GetType(Uri), GetType(ThemeSelector), New UIPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf CurrentThemeDictionaryChanged)))
    ' FULL PROPERTIES
    Public Shared Function GetCurrentThemeDictionary(obj As DependencyObject) As Uri
        Return CType(obj.GetValue(CurrentThemeDictionaryProperty), Uri)
    End Function

    Public Shared Sub SetCurrentThemeDictionary(obj As DependencyObject, value As Uri)
        obj.SetValue(CurrentThemeDictionaryProperty, value)
    End Sub

    ' CALL-BACKS
    Private Shared Sub CurrentThemeDictionaryChanged(obj As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' A FrameworkElement gets the theme in its own resources; any other DependencyObject
        ' changes the application-wide theme.
        If TypeOf obj Is FrameworkElement Then
            ApplyTheme(TryCast(obj, FrameworkElement), GetCurrentThemeDictionary(obj))
        Else
            ApplyTheme(GetCurrentThemeDictionary(obj))
        End If
    End Sub
    ' METHODS

    Public Shared Sub ApplyTheme(targetElement As FrameworkElement, templateName As Api.TemplateName)
        If targetElement IsNot Nothing Then
            Dim dictionary As ThemeResourceDictionary = Nothing
            Select Case templateName
                Case Api.TemplateName.Classic
                    dictionary = New ThemeResourceDictionary With {
                .Source = New Uri("/Ixtelix.ReportServer.UI;component/Resources/ClassicStyle.xaml", UriKind.Relative)
            }
                Case Api.TemplateName.Modern
                    dictionary = New ThemeResourceDictionary With {
            .Source = New Uri("/Ixtelix.ReportServer.UI;component/Resources/ModernStyle.xaml", UriKind.Relative)
            }
            End Select
            ' Inserted at index 0 so dictionaries merged after it take precedence over the theme
            ' on duplicate keys.
            targetElement.Resources.MergedDictionaries.Insert(0, dictionary)
            Dim allDicts = (From dict In targetElement.Resources.MergedDictionaries.OfType(Of ThemeResourceDictionary)).ToList()
            For Each rsdict In allDicts
                ' Equals falls back to reference identity here, so only the just-created
                ' dictionary stays and every older theme dictionary on the element is removed.
                If Not Equals(dictionary, rsdict) Then
                    targetElement.Resources.MergedDictionaries.Remove(rsdict)
                End If
            Next
        End If
    End Sub

    Public Shared Sub ApplyTheme(dictionaryUri As Uri)

        Dim dictionary As ThemeResourceDictionary = Nothing
        ' A Nothing Uri adds no dictionary, so the loop below removes every theme dictionary from
        ' the application.
        If dictionaryUri IsNot Nothing Then
            dictionary = New ThemeResourceDictionary()
            dictionary.Source = dictionaryUri
            Application.Current.Resources.MergedDictionaries.Add(dictionary)
        End If
        Dim allDicts = (From dict In Application.Current.Resources.MergedDictionaries.OfType(Of ThemeResourceDictionary)).ToList()
        For Each rsdict In allDicts
            If Not Equals(dictionary, rsdict) Then
                Application.Current.Resources.MergedDictionaries.Remove(rsdict)
            End If
        Next

    End Sub

    Private Shared Sub ApplyTheme(targetElement As FrameworkElement, dictionaryUri As Uri)
        If targetElement IsNot Nothing Then
            Dim dictionary As ThemeResourceDictionary = Nothing
            If dictionaryUri IsNot Nothing Then
                dictionary = New ThemeResourceDictionary()
                dictionary.Source = dictionaryUri
                targetElement.Resources.MergedDictionaries.Insert(0, dictionary)
            End If
            Dim allDicts = (From dict In targetElement.Resources.MergedDictionaries.OfType(Of ThemeResourceDictionary)).ToList()
            For Each rsdict In allDicts
                If Not Equals(dictionary, rsdict) Then
                    targetElement.Resources.MergedDictionaries.Remove(rsdict)
                End If
            Next
        End If
    End Sub
End Class
