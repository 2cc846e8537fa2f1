Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.Windows.Controls.Core
Imports Ixtelix.Windows.Tools

Class RptParamTypeDetailsControl

    ''' <summary>
    ''' this user control shall display the details od a selected parameter type within a window... so it needs a datasource... that's what it is made for....
    ''' </summary>
    Public Sub New()

        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' This usercontrol shall show details of a selected parameter type...
    ''' </summary>
    Private ReadOnly Property ParameterType As ParameterType
        Get
            Return TryCast(DataContext, ParameterType)
        End Get
    End Property

    Private Sub RptParameterTypeDetailsControl_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Initialized fires after InitializeComponent, so both combo boxes exist here.
        cboParType.ItemsSource = HardCodedLists.ParTypes
        cboAppType.ItemsSource = HardCodedLists.AppTypes
    End Sub

    ''' <summary>
    ''' Sets the state of cboAppType
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub cboParType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboParType.SelectionChanged
        DisableEnableCoboAppType()
    End Sub
    ''' <summary>
    ''' Sets the state of cbo to disabled if ParType <> 1
    ''' Resets the AppType to nothing
    ''' </summary>
    ''' <remarks>AppType only needed for ParType 1, Text</remarks>
    Private Sub DisableEnableCoboAppType()
        ' Nothing happens until DataContext is a ParameterType.
        If ParameterType IsNot Nothing Then
            Select Case ParameterType.ParType
                Case ParType.Variable
                    cboAppType.IsEnabled = True
                Case Else
                    cboAppType.IsEnabled = False
                    ' This writes to the bound data object. Any ParType other than 1 permanently
                    ' clears AppType to 0, including when a new DataContext is first assigned.
                    ParameterType.AppType = 0
            End Select
        End If
    End Sub

    Private Sub RptParamTypeDetailsControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        DisableEnableCoboAppType()
        ' The whole control stays disabled while there is nothing to edit.
        If DataContext Is Nothing Then
            IsEnabled = False
        Else
            IsEnabled = True
        End If
    End Sub
End Class
