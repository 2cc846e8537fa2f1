Imports System.Windows.Forms
Imports System.ComponentModel, Microsoft.Win32

Public Class StatusInfo
#Region "Properties"

    ''' <summary>
    ''' Define the progress bar's maximum value. An ArgumentOutOfRangeException is thrown if value less than zero.
    ''' </summary>
    ''' <value>Maximum value</value>
    Public Property Maximum As Integer
        Get
            Return ProgressBar1.Maximum
        End Get
        Set(value As Integer)
            ProgressBar1.Maximum = value
        End Set
    End Property

    ''' <summary>
    ''' Specify the current position of the progress bar. Current value will change at run time.
    ''' The maximum is raised if value is greater than it. An ArgumentOutOfRangeException is thrown if value is less than the minimum.
    ''' </summary>
    ''' <value>Actual value</value>
    Public Property Value As Integer
        Get
            Return ProgressBar1.Value
        End Get
        Set(value As Integer)
            ' Maximum is raised first because ProgressBar throws when Value exceeds Maximum.
            If Me.Maximum < value Then
                Me.Maximum = value
            End If
            ProgressBar1.Value = value
            If value <= 0 Then
                Me.Text = "Fortschrittsanzeige"
            Else
                ' Here value is positive and Maximum is at least value, so there is no division by
                ' zero. Value 30 of Maximum 120 gives 25, shown as "25% Abgeschlossen".
                Dim percent As Integer = CInt(Me.Value / Me.Maximum * 100)
                Me.Text = percent.ToString("0") & "% Abgeschlossen"
            End If
        End Set
    End Property

    ''' <summary>
    ''' Define the progress bar's minimum value. An ArgumentOutOfRangeException is thrown if value is less than zero.
    ''' </summary>
    ''' <value>Minimum value</value>
    Public Property Minimum As Integer
        Get
            Return ProgressBar1.Minimum
        End Get
        Set(value As Integer)
            ProgressBar1.Minimum = value
        End Set
    End Property

    ''' <summary>
    ''' Specify an info text
    ''' </summary>
    ''' <value>A short info text</value>
    Public Property InfoText As String
        Get
            Return lblInfoText.Text
        End Get
        Set(value As String)
            lblInfoText.Text = value
        End Set
    End Property

#End Region

#Region "Constructors/Methods"

    Public Sub New()
        Me.InitializeComponent()
        ' Clears the text the designer resources put into the label.
        lblInfoText.Text = ""
    End Sub

    Public Sub SetMaximum(value As Integer)
        Me.Maximum = value
    End Sub

    Public Sub UpdateState(value As Integer, text As String)
        Me.Value = value
        Me.InfoText = text
        ' Refresh repaints at once, so progress shows even while the caller keeps the UI thread
        ' busy.
        Me.Refresh()
    End Sub

#End Region

End Class
