' Stand-in for the accounting web service (the REST service InterfaceMir calls): starts FibuService
' on 127.0.0.1. Port and data file come from App.config (Port, DataFile) or the command line. It
' serves until the process is stopped.
Imports System.Configuration

Module Program
    Sub Main(args As String())
        Dim port As Integer = CInt(If(args.Length > 0, args(0), ConfigurationManager.AppSettings("Port")))
        Dim dataFile As String = If(args.Length > 1, args(1), ConfigurationManager.AppSettings("DataFile"))
        Using service As New FibuService(IO.File.ReadAllText(dataFile))
            service.Start(port)
            Console.WriteLine("Fibu web service stand-in on " & service.BaseUrl & " - Ctrl+C or kill stops it.")
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub
End Module
