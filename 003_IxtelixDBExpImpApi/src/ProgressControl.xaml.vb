''' <summary>
''' Shows progress for an export/import run: one bar for the whole database and one for the current
''' table, plus text for the action, state, file path, clock and file-storage path. Two dependency
''' properties show or hide the table group and the storage label through change callbacks. All
''' other content comes from the DataContext: when a ProgressDataflowInfo is assigned, its values
''' are copied into the controls and the percentages are computed. Any other context resets the
''' display. The handler runs only when the DataContext reference changes.
''' </summary>
Public Class ProgressControl


  Public Sub New()
    InitializeComponent()
  End Sub

  ''' <summary>
  ''' Defaults to Visible and binds two-way by default. The callback applies the value to the table
  ''' bar and both table labels together.
  ''' </summary>
  Public Shared ReadOnly TableProgressVisibilityProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(TableProgressVisibility), GetType(Visibility), GetType(ProgressControl),
                                New FrameworkPropertyMetadata(Visibility.Visible,
                                                              FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                              AddressOf OnTableProgressVisibilityChanged))

  Public Property TableProgressVisibility As Visibility
    Get
      Return GetValue(TableProgressVisibilityProperty)
    End Get
    Set(value As Visibility)
      SetValue(TableProgressVisibilityProperty, value)
    End Set
  End Property

  Private Shared Sub OnTableProgressVisibilityChanged(ByVal source As DependencyObject,
                                                      ByVal e As DependencyPropertyChangedEventArgs)
    If Not Object.Equals(e.OldValue, e.NewValue) Then
      Dim contol As ProgressControl = DirectCast(source, ProgressControl)
      ' NewValue arrives boxed as Object and is converted back to Visibility on assignment.
      contol.ProgressBarTable.Visibility = e.NewValue
      contol.labelPercentageTable.Visibility = e.NewValue
      contol.labelTable.Visibility = e.NewValue
    End If
  End Sub

  Public Shared ReadOnly FileStorageVisibilityProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(FileStorageVisibility), GetType(Visibility), GetType(ProgressControl),
                                New FrameworkPropertyMetadata(Visibility.Visible,
                                                              FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                              AddressOf OnFileStorageVisibilityChanged))

  Public Property FileStorageVisibility As Visibility
    Get
      Return GetValue(FileStorageVisibilityProperty)
    End Get
    Set(value As Visibility)
      SetValue(FileStorageVisibilityProperty, value)
    End Set
  End Property

  Private Shared Sub OnFileStorageVisibilityChanged(ByVal source As DependencyObject,
                                                    ByVal e As DependencyPropertyChangedEventArgs)
    If Not Object.Equals(e.OldValue, e.NewValue) Then
      Dim contol As ProgressControl = DirectCast(source, ProgressControl)
      ' Only the storage label follows this property, and it keeps its text while hidden.
      contol.labelFileStorage.Visibility = e.NewValue
    End If
  End Sub


  Private Sub ExportProgressControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
    ' TryCast gives Nothing both for a cleared context and for an object of another type, so both
    ' reset the display.
    Dim dataContext As ProgressDataflowInfo = TryCast(e.NewValue, ProgressDataflowInfo)

    If dataContext Is Nothing Then
      ProgressBarAll.Maximum = 1
      ProgressBarAll.Minimum = 0
      ProgressBarAll.Value = 0
      ProgressBarAll.IsIndeterminate = False

      ProgressBarTable.Maximum = 1
      ProgressBarTable.Minimum = 0
      ProgressBarTable.Value = 0
      ProgressBarTable.IsIndeterminate = False

      tbCurrentAction.Text = ""
      labelAllDatabase.Text = ""
      labelPercentageAll.Text = ""
      labelTable.Text = ""
      labelPercentageTable.Text = ""
      tbProgressState.Text = ""
      tbCurrentAction.Text = ""
      tbFilePath.Text = ""
      lbClock.Text = "0:0:0"
      labelFileStorage.Text = ""

      Return
    End If

    ' A Nothing string or a number of -1 or less means "no value". Such fields keep whatever the
    ' previous context wrote, so a partial info object updates only the fields it sets.
    If dataContext.DatabaseName IsNot Nothing Then labelAllDatabase.Text = dataContext.DatabaseName
    If dataContext.TableName IsNot Nothing Then labelTable.Text = dataContext.TableName
    ' Maximum is set before Minimum and Value because RangeBase coerces Value into the current
    ' range. Setting Value 500 while an old Maximum of 100 is still in place would clip it to 100.
    If dataContext.MaximumDatabase > -1 Then ProgressBarAll.Maximum = dataContext.MaximumDatabase
    If dataContext.MinimumDatabase > -1 Then ProgressBarAll.Minimum = dataContext.MinimumDatabase
    If dataContext.ValueDatabase > -1 Then ProgressBarAll.Value = dataContext.ValueDatabase
    If dataContext.MaximumTable > -1 Then ProgressBarTable.Maximum = dataContext.MaximumTable
    If dataContext.MinimumTable > -1 Then ProgressBarTable.Minimum = dataContext.MinimumTable
    If dataContext.ValueTable > -1 Then ProgressBarTable.Value = dataContext.ValueTable
    If dataContext.ProgressState IsNot Nothing Then tbProgressState.Text = dataContext.ProgressState
    If dataContext.CurrentAction IsNot Nothing Then tbCurrentAction.Text = dataContext.CurrentAction
    If dataContext.FileOutputPath IsNot Nothing Then tbFilePath.Text = dataContext.FileOutputPath
    If dataContext.Time IsNot Nothing Then lbClock.Text = dataContext.Time
    If dataContext.FileStoragePath IsNot Nothing Then labelFileStorage.Text = dataContext.FileStoragePath

    If Not dataContext.IsIndeterminate Then
      ' The percentage ignores Minimum. For example, Value 25 with Maximum 200 gives 25*100/200 =
      ' 12.5, shown as "12.50%". A Maximum of 0 would divide by zero, so it shows "0.00%" instead.
      If ProgressBarAll.Maximum > 0 Then
        labelPercentageAll.Text = FormatNumber((ProgressBarAll.Value * 100 / ProgressBarAll.Maximum), 2) & "%"
      Else
        labelPercentageAll.Text = "0.00%"
      End If
    Else
      labelPercentageAll.Text = ""
    End If

    ' Table percentage is computed even when the database bar is indeterminate.
    If ProgressBarTable.Maximum > 0 Then
      labelPercentageTable.Text = FormatNumber((ProgressBarTable.Value * 100 / ProgressBarTable.Maximum), 2) & "%"
    Else
      labelPercentageTable.Text = "0.00%"
    End If
    ' Applied last, after the percentage label has been chosen from the same flag.
    ProgressBarAll.IsIndeterminate = dataContext.IsIndeterminate
  End Sub

End Class
