Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

''' <summary>
''' UniformGrid of the daily visualizer's header and timeline cells. A child marked with the
''' attached IsViewbox is scaled to its cell (like a Viewbox) instead of being cut off.
''' </summary>
Public Class BubblingUniformGrid
    Inherits UniformGrid

    ''' <summary>
    ''' AffectsParentArrange makes a change to IsViewbox on a child run this grid's arrange pass
    ''' again, so the child's scale is worked out anew; the default False leaves a child as the
    ''' UniformGrid lays it out.
    ''' </summary>
    Public Shared ReadOnly IsViewboxProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("IsViewbox", GetType(Boolean), GetType(BubblingUniformGrid),
                                            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsParentArrange))

    Public Shared Function GetIsViewbox(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(IsViewboxProperty))
    End Function

    Public Shared Sub SetIsViewbox(element As DependencyObject, value As Boolean)
        element.SetValue(IsViewboxProperty, value)
    End Sub

    ''' <summary>
    ''' Cell size comes from Columns (0 is taken as 1) and the child count; for example 7 children
    ''' in 3 columns give 3 rows, so a 300 by 90 area has cells of 100 by 30.
    ''' </summary>
    Protected Overrides Function ArrangeOverride(arrangeSize As Size) As Size
        Dim result As Size = MyBase.ArrangeOverride(arrangeSize)
        Dim cols As Integer = Math.Max(1, Columns)
        Dim rws As Integer = Math.Max(1, CInt(Math.Ceiling(InternalChildren.Count / cols)))
        Dim cellWidth As Double = arrangeSize.Width / cols
        Dim cellHeight As Double = arrangeSize.Height / rws
        For Each child As UIElement In InternalChildren
            ' A child whose IsViewbox is False is skipped, so its RenderTransform stays as it was.
            If child Is Nothing OrElse Not GetIsViewbox(child) Then Continue For
            Dim desired As Size = child.DesiredSize
            ' A zero or negative desired size gives no ratio to scale by, so such a child keeps
            ' its current transform.
            If desired.Width <= 0 OrElse desired.Height <= 0 Then Continue For
            ' The scale is capped at 1, so children only shrink and never grow; for example, a
            ' desired size of 200 by 20 in a 100 by 30 cell gives Min(0.5, 1.5) = 0.5.
            Dim scale As Double = Math.Min(1.0, Math.Min(cellWidth / desired.Width, cellHeight / desired.Height))
            ' Identity undoes an earlier shrink once the child fits again; a RenderTransform does
            ' not change layout, so the child keeps its full slot and is only drawn smaller.
            child.RenderTransform = If(scale < 1.0, New ScaleTransform(scale, scale), Transform.Identity)
        Next
        ' The scaling does not change the grid's own size, so the base result is returned
        ' unchanged.
        Return result
    End Function

End Class
