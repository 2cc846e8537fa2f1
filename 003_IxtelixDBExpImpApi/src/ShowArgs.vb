''' <summary>
''' Handles the informational command-line switches. Logo, help and version each have a list
''' overload, which searches the raw arguments for its switch strings, and a Boolean overload for
''' flags that are already parsed. After writing its text, each one calls
''' ArgumentsExtension.CloseConsole with the silent flag. The Boolean version overload sends its
''' text through Utils.ShowInformation rather than the console. Matching is case-sensitive, because
''' List.Contains compares exact strings. ShowArguments prints each argument and logs them as one
''' entry. When "pw:" starts at the second character, only the first four characters are kept, so
''' "-pw:x" becomes "-pw:****".
''' </summary>
Friend Class ShowArgs

  Public Shared Sub ShowLogo(clArgs As List(Of String), silent As Boolean)
    If clArgs.Contains("-logo") Or clArgs.Contains("/logo") Then
      Console.WriteLine(GlobalStrings.Logo)
      ArgumentsExtension.CloseConsole(silent)
    End If
  End Sub

  Public Shared Sub ShowLogo(show As Boolean, silent As Boolean)
    If show Then
      Console.WriteLine(GlobalStrings.Logo)
      ArgumentsExtension.CloseConsole(silent)
    End If
  End Sub


  Public Shared Sub ShowHelp(clArgs As List(Of String), silent As Boolean)
    If clArgs.Contains("/?") Or clArgs.Contains("-?") Or clArgs.Contains("/h") Or clArgs.Contains("-h") Then
      Console.WriteLine(GlobalStrings.HelpText)
      ArgumentsExtension.CloseConsole(silent)
    End If
  End Sub

  Public Shared Sub ShowHelp(show As Boolean, silent As Boolean)
    If show Then
      Console.WriteLine(GlobalStrings.HelpText)
      ArgumentsExtension.CloseConsole(silent)
    End If
  End Sub

  Public Shared Sub ShowVersion(clArgs As List(Of String), silent As Boolean)
    If clArgs.Contains("-version") Or clArgs.Contains("version") Then
      Dim exeVer As String = Utils.GetExeVersion()
      Dim exeName As String = Utils.GetExeName()
      Dim exeYear As String = Utils.GetYear()
      Console.WriteLine($"Ixtelix AG (®) DBExpImp Command Line Tool{vbCrLf}[Version {exeVer}]{vbCrLf}Copyright (©) {exeYear} Ixtelix AG Providing Solutions. All rights reserved.")
      ArgumentsExtension.CloseConsole(silent)
    End If
  End Sub

  Public Shared Sub ShowVersion(show As Boolean, silent As Boolean)
    If show Then
      Dim exeVer As String = Utils.GetExeVersion()
      Dim exeName As String = Utils.GetExeName()
      Dim exeYear As String = Utils.GetYear()
      Utils.ShowInformation($"Ixtelix AG (®) DBExpImp Command Line Tool{vbCrLf}[Version {exeVer}]{vbCrLf}Copyright (©) {exeYear} Ixtelix AG Providing Solutions. All rights reserved.", silent)
      ArgumentsExtension.CloseConsole(silent)
    End If
  End Sub

  ''' <summary>
  ''' Writes every argument to the console and logs them all as one entry, the -pw value as ****.
  ''' </summary>
  Public Shared Sub ShowArguments(clArgs As List(Of String))
    Dim content As String = String.Empty

    For Each arg As String In clArgs
      Dim result As String = $"GetCommandLineArgs: {If(arg.IndexOf("pw:", StringComparison.OrdinalIgnoreCase) = 1, arg.Substring(0, 4) & "****", arg)}"
      content &= $"{result}{vbCrLf}"
      Console.WriteLine(result)
    Next

    Utils.Log.Info(content)
    Console.WriteLine()
  End Sub

End Class
