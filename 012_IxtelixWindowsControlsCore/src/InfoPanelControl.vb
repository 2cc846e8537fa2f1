Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Shows when and by whom the bound record (DataContext) was last changed, from its DateEdited and
''' UserEdited properties. UpdateInfos reads them again, e.g. after a save.
''' </summary>
Public Class InfoPanelControl
  Inherits TextBlock

  Public Sub New()
    Margin = New Thickness(3)
  End Sub

  Public Sub UpdateInfos()
    Dim prps As PropertyDescriptorCollection = If(DataContext Is Nothing, Nothing, TypeDescriptor.GetProperties(DataContext))
    Dim dateEdited As PropertyDescriptor = prps?.Find("DateEdited", True)
    Dim userEdited As PropertyDescriptor = prps?.Find("UserEdited", True)
    If dateEdited Is Nothing AndAlso userEdited Is Nothing Then
      Text = ""
    Else
      Text = String.Format("Zuletzt geändert am {0:g} von {1}", dateEdited?.GetValue(DataContext), userEdited?.GetValue(DataContext))
    End If
  End Sub

  Private Sub InfoPanelControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
    UpdateInfos()
  End Sub

End Class
