Imports System.Windows.Media

''' <summary>
''' Start of the DBExpImp Command Line Tool. The command line goes into an Export or Import
''' (-i), duplicate switches are refused, help, version and logo only print, and otherwise the job
''' runs. The exit code is 0 on success and 1 otherwise.
''' </summary>
Friend Module Program

    <STAThread()>
    Friend Function Main() As Integer
        ArgumentsExtension.InitParameters()
        If ArgumentsExtension.IS_TRIAL AndAlso Utils.TimeBomb() Then Return 1

        ' Element 0 is the program itself, as Instantiate expects.
        Dim clArgs As List(Of String) = Environment.GetCommandLineArgs().ToList()
        Dim args As Arguments
        If clArgs.Skip(1).Any(Function(arg) arg.Length = 2 AndAlso "-/".Contains(arg(0)) AndAlso Char.ToLower(arg(1)) = "i"c) Then
            args = New Import()
        Else
            args = New Export()
        End If
        ArgumentsExtension.Instantiate(args, clArgs)
        ' A switch that failed to parse has shown its error.
        If ArgumentsExtension.CloseLibrary Then Return 1

        If Utils.ExistArgsDupplicates(clArgs) Then
            Utils.ShowError(String.Format("{1}{0}{2}", vbCrLf, GlobalStrings.IncorrectArgument, Utils.ConvertListToString(Utils.GetArgsDuplicates(clArgs), ", ")), args.Silent)
            Return 1
        End If

        If args.Help OrElse clArgs.Intersect({"-version", "version", "-logo", "/logo"}).Any() Then
            ShowArgs.ShowHelp(args.Help, args.Silent)
            ShowArgs.ShowVersion(clArgs, args.Silent)
            ShowArgs.ShowLogo(clArgs, args.Silent)
            Return 0
        End If

        Dim result As Boolean = False
        Try
            InitApplication()
        Catch ex As Exception
            ' Without WPF (Mono) the checks and messages still run; the windows can't open.
            Utils.Log.Error(ex)
        End Try
        Try
            If TypeOf args Is Import Then
                ' A silent run asks no confirmation.
                result = DirectCast(args, Import).Start(args.Silent)
            Else
                result = DirectCast(args, Export).Start()
            End If
        Catch ex As Exception
            Utils.Log.Fatal(ex)
            Console.WriteLine(String.Format("THE END: {0}", ex.Message))
        End Try
        Return If(result, 0, 1)
    End Function

    ''' <summary>
    ''' The WPF application for the dump info and progress windows, with the resources that
    ''' DumpInfoWindow takes from it. It stays up until the program ends.
    ''' </summary>
    Private Sub InitApplication()
        Dim app As New Application() With {.ShutdownMode = ShutdownMode.OnExplicitShutdown}
        app.Resources.Add("IconOk", Geometry.Parse("M 0,6 L 2,4 L 5,7 L 12,0 L 14,2 L 5,11 Z"))
        app.Resources.Add("IconCancel", Geometry.Parse("M 0,2 L 2,0 L 6,4 L 10,0 L 12,2 L 8,6 L 12,10 L 10,12 L 6,8 L 2,12 L 0,10 L 4,6 Z"))
        app.Resources.Add("ButtonTextBrush", New SolidColorBrush(Color.FromArgb(&H30, &H80, &H80, &H80)))
    End Sub

End Module
