''' <summary>
''' Represents data for a message box
''' </summary>
Public Class TextLine

 Private _text As String
 Private _caption As String
 Private _icon As Integer
 Private _number As Integer
 Private _button1Text As String
 Private _button2Text As String
 Private _button3Text As String
 Private _button4Text As String
 Private _button5Text As String
 Private _button1Width As String
 Private _button2Width As String
 Private _button3Width As String
 Private _button4Width As String
 Private _button5Width As String
 Private _art As String

 ''' <summary>
 ''' Stores the caller's number first, so it is set even when parsing stops early on a row without a
 ''' leading numeric field.
 ''' </summary>
 Friend Sub New(ByVal line As String, number As Integer)
  _number = number
  Me.AnalyzeString(line)
 End Sub

 Public ReadOnly Property Number As Integer
  Get
   Return _number
  End Get
 End Property

 Public ReadOnly Property MessageText As String
  Get
   Return _text
  End Get
 End Property

 Public ReadOnly Property Caption As String
  Get
   Return _caption
  End Get
 End Property

 ''' <summary>
 ''' Comes from the first two characters of the row, converted with CInt.
 ''' </summary>
 Public ReadOnly Property Icon As Integer
  Get
   Return _Icon
  End Get
 End Property

 ''' <summary>
 ''' Each button slot is a 30-character trimmed text followed by its 6-character width, so button n
 ''' text starts 36 characters after button n-1.
 ''' </summary>
 Public ReadOnly Property Button1Text As String
  Get
   Return _button1Text
  End Get
 End Property

 Public ReadOnly Property Button2Text As String
  Get
   Return _button2Text
  End Get
 End Property

 Public ReadOnly Property Button3Text As String
  Get
   Return _button3Text
  End Get
 End Property

 Public ReadOnly Property Button4Text As String
  Get
   Return _button4Text
  End Get
 End Property

 Public ReadOnly Property Button5Text As String
  Get
   Return _button5Text
  End Get
 End Property

 Public ReadOnly Property Button1Width As String
  Get
   Return _button1Width
  End Get
 End Property

 Public ReadOnly Property Button2Width As String
  Get
   Return _button2Width
  End Get
 End Property

 Public ReadOnly Property Button3Width As String
  Get
   Return _button3Width
  End Get
 End Property

 Public ReadOnly Property Button4Width As String
  Get
   Return _button4Width
  End Get
 End Property

 Public ReadOnly Property Button5Width As String
  Get
   Return _button5Width
  End Get
 End Property

 ''' <summary>
 ''' Parses one fixed-width row by walking pos through the lengths in laenge in order, slicing each
 ''' field with Mid and trimming the text ones; fields past the row's end come back empty from Mid.
 ''' Worked offsets: the message text starts at 1+2+2+1+6+6+100 = 118, the caption at 368, button 1
 ''' text at 468 and its width at 498.
 ''' </summary>
 Public Sub AnalyzeString(ByVal row As String)
  ' Indexes 1 to 19 hold field lengths in row order; index 0 is not set.
  Const N = 20
  Dim zwi As String
  Dim laenge(N) As Integer
  Dim pos As Integer

  laenge(1) = 2
  laenge(2) = 2
  laenge(3) = 1
  laenge(4) = 6
  laenge(5) = 6
  laenge(6) = 100
  laenge(7) = 250
  laenge(8) = 100
  laenge(9) = 30
  laenge(10) = 6
  laenge(11) = 30
  laenge(12) = 6
  laenge(13) = 30
  laenge(14) = 6
  laenge(15) = 30
  laenge(16) = 6
  laenge(17) = 30
  laenge(18) = 6
  laenge(19) = 100

  pos = 1

  zwi = Mid(row, pos, laenge(1))
  ' A row whose first two characters are not numeric is left unparsed, keeping every field at its
  ' default.
  If Not IsNumeric(zwi) Then
   Exit Sub
  End If 'am Anfang eine number

  _icon = CInt(zwi)
  pos = pos + laenge(1)
  zwi = Mid(row, pos, laenge(2))
  _art = Trim(zwi)
  pos = pos + laenge(2)
  ' The next four fields, of 1, 6, 6 and 100 characters, are read but not kept; only their lengths
  ' move pos forward.
  zwi = Mid(row, pos, laenge(3))
  'hier irr steht
  pos = pos + laenge(3)
  zwi = Mid(row, pos, laenge(4))
  'hier Anfang steht
  pos = pos + laenge(4)
  zwi = Mid(row, pos, laenge(5))
  'hier Ende steht steht
  pos = pos + laenge(5)
  zwi = Mid(row, pos, laenge(6))
  'hier soundfile
  pos = pos + laenge(6)
  zwi = Mid(row, pos, laenge(7))
  _text = Trim(zwi)
  pos = pos + laenge(7)
  zwi = Mid(row, pos, laenge(8))
  _caption = Trim(zwi)
  pos = pos + laenge(8)
  zwi = Mid(row, pos, laenge(9))
  _Button1Text = Trim(zwi)
  pos = pos + laenge(9)
  ' Button widths are stored as the raw six characters, untrimmed and unconverted, so callers get
  ' any padding as is.
  _Button1Width = Mid(row, pos, laenge(10))
  pos = pos + laenge(10)
  zwi = Mid(row, pos, laenge(11))
  _Button2Text = Trim(zwi)
  pos = pos + laenge(11)
  _Button2Width = Mid(row, pos, laenge(12))
  pos = pos + laenge(12)
  zwi = Mid(row, pos, laenge(13))
  _Button3Text = Trim(zwi)
  pos = pos + laenge(13)
  _Button3Width = Mid(row, pos, laenge(14))
  pos = pos + laenge(14)
  zwi = Mid(row, pos, laenge(15))
  _Button4Text = Trim(zwi)
  pos = pos + laenge(15)
  _Button4Width = Mid(row, pos, laenge(16))
  pos = pos + laenge(16)
  zwi = Mid(row, pos, laenge(17))
  _Button5Text = Trim(zwi)
  pos = pos + laenge(17)
  _Button5Width = Mid(row, pos, laenge(18))
  pos = pos + laenge(18)
  zwi = Mid(row, pos, laenge(1))
'ignore the sound (laenge(19))
 End Sub

End Class
