Imports Ixtelix.ThirdParty.PreInterface

Friend Module HelperFuncs
  Friend Const MESSAGE_TEST_FAIL As String = "Verbindungstest ist fehlgeschlagen."
  Friend Const MESSAGE_TEST_SUCCESS As String = "Verbindugstest war erfolgreich."
  Public Function SplitUriFromString(baseAPI As BaseAPI, inputString As String) As String
    If baseAPI Is Nothing Then
      Throw New ArgumentNullException(NameOf(baseAPI))
    End If

    Try
      Dim splits As String()
      Dim scheme As String
      Dim host As String = ""
      ' -1 lets UriBuilder use the scheme's default port.
      Dim port As Integer = -1
      Dim pathBeginning As String = ""
      Dim pathCategory As String = ""
      Dim pathEnding As String = ""
      Dim query As String = ""
      Dim res As String = ""

      splits = inputString.Split(New String() {"://"}, StringSplitOptions.None)

      scheme = splits(0)

      Dim hostCharLength = splits(1).IndexOf("/")
      If hostCharLength > -1 Then
        host = splits(1).Substring(0, hostCharLength)
        res = splits(1).Substring(hostCharLength + 1)

        splits = host.Split(":"c)
        host = splits(0)
        If splits.Length = 2 AndAlso IsNumeric(splits(1)) Then port = CInt(splits(1))

        splits = res.Split("?"c)
        ' The query is taken only when exactly one "?" is present. Otherwise it stays empty.
        If splits.Count = 2 Then query = splits(1)

        splits = splits(0).Split("/"c)

        Dim splitLength As Integer = splits.Count
        ' Every segment except the last forms PathBeginning, with a trailing slash.
        If splitLength > 1 Then pathBeginning = String.Join("/", splits, 0, splitLength - 1) & "/" 'Maybe use other logic than beginning/End
        If splitLength > 0 Then
          Dim pathEndingString As String = splits(splitLength - 1)
          'Get matching pathCategory
          For Each category As String In PCategory.Categories
            If pathEndingString.Contains(category) Then
              baseAPI.PathCategory = category
              baseAPI.PathEnding = pathEndingString.Replace(category, "")
              Exit For
            End If
          Next
        End If
      Else
        host = splits(1)
        splits = host.Split(":"c)
        host = splits(0)
        If splits.Length = 2 AndAlso IsNumeric(splits(1)) Then port = CInt(splits(1))
      End If

      baseAPI.Scheme = scheme
      baseAPI.Host = host
      baseAPI.Port = port
      baseAPI.PathBeginning = pathBeginning

      Return query
    Catch ex As Exception
    End Try
    Return ""
  End Function


  ''' <summary>
  ''' Returns True only for Accepted. On any failure it shows a message box when showMsg is set, and
  ''' otherwise throws. It never returns False without showing the box.
  ''' </summary>
  <System.Runtime.CompilerServices.Extension()>
  Friend Function ValidateResult(Of T)(result As NResult(Of T), Optional showMsg As Boolean = False, Optional msgTitle As String = "Verbindungsfehler") As Boolean
    Dim state As Boolean = False

    Dim msg As String = ""
    Dim msgImage As Integer = System.Windows.MessageBoxImage.Information

    If result Is Nothing Then
      msg = MESSAGE_TEST_FAIL
      msgImage = System.Windows.MessageBoxImage.Exclamation
    ElseIf result.Code <> NResponseCode.Accepted Then
      msg = MESSAGE_TEST_FAIL
      msg &= vbCrLf & vbCrLf & result.Message
      msgImage = System.Windows.MessageBoxImage.Exclamation
    Else
      msg = MESSAGE_TEST_SUCCESS
      state = True
    End If

    If Not state Then
      If showMsg Then
        ShowMessage(msg, msgTitle, System.Windows.MessageBoxButton.OK, msgImage)
      Else
        Throw New InvalidOperationException("Response error: " & msg)
      End If
    End If

    Return state
  End Function

  ''' <summary>
  ''' True where WPF is installed (Windows). Under Mono it is not: there the web service calls run
  ''' without the wait cursor, and ShowMessage writes its text to Trace instead of showing a box.
  ''' </summary>
  Friend ReadOnly HasWpf As Boolean = Type.GetType("System.Windows.MessageBox, PresentationFramework, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35") IsNot Nothing

  ''' <summary>
  ''' System.Windows.MessageBox.Show in a method of its own, so that the methods calling it also run
  ''' where WPF is missing. button and image are MessageBoxButton and MessageBoxImage values.
  ''' </summary>
  Friend Function ShowMessage(text As String, caption As String, Optional button As Integer = 0, Optional image As Integer = 0) As Integer
    If Not HasWpf Then
      Trace.WriteLine(caption & ": " & text)
      Return 0
    End If
    Return ShowWpfMessage(text, caption, button, image)
  End Function

  Private Function ShowWpfMessage(text As String, caption As String, button As Integer, image As Integer) As Integer
    Return System.Windows.MessageBox.Show(text, caption, CType(button, System.Windows.MessageBoxButton), CType(image, System.Windows.MessageBoxImage))
  End Function

  ''' <summary>
  ''' An amount in the booking currency as the service takes it: two decimals and a point.
  ''' </summary>
  Friend Function ToBuchwaehr(amount As Decimal) As String
    Return amount.ToString("0.00", Globalization.CultureInfo.InvariantCulture)
  End Function

End Module
