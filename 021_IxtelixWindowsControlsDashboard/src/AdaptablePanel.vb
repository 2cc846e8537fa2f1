' Stacks its children from top to bottom, and each one spans the panel's full width. Measuring
' reports the widest child and the sum of the desired heights. Arranging gives each child its
' desired height when space is short. Otherwise it fills the whole height: tall children keep
' their desired height and the rest share what remains equally.
Imports System.Windows
Imports System.Windows.Controls

Friend Class AdaptablePanel
       Inherits Panel

       Protected Overrides Function MeasureOverride(availableSize As Size) As Size
           Dim maxWidth As Double = 0
           Dim totalHeight As Double = 0

           ' Every child is measured against the full available size, not against the space left
           ' over by the children before it.
           For Each child As UIElement In InternalChildren
               child.Measure(availableSize)

               If child.DesiredSize.Width > maxWidth Then
                   maxWidth = child.DesiredSize.Width
               End If

               totalHeight += child.DesiredSize.Height
           Next

           Return New Size(maxWidth, totalHeight)
       End Function

       Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
           If Me.InternalChildren.Count = 0 Then Return finalSize

           Dim offset As Double = 0

           Dim totalHeight As Double = 0
           Dim children As List(Of UIElement) = New List(Of UIElement)()

           For Each elem As UIElement In Me.InternalChildren
               totalHeight += elem.DesiredSize.Height

               children.Add(elem)
           Next

           ' Each child keeps its desired height here, so the last children run past the panel's
           ' bottom edge.
           If totalHeight > finalSize.Height Then
               '// Zu wenig Platz -> alle geben ihr letztes
               offset = 0

               For Each child As UIElement In InternalChildren
                   Dim newSize As Size = New Size(finalSize.Width, child.DesiredSize.Height)
                   Dim newPos As Rect = New Rect(New Point(0, offset), newSize)

                   child.Arrange(newPos)
                   offset += newSize.Height
               Next
           Else
               '// Platz restlos aufteilen
               Dim sortedList As List(Of UIElement) = (From c As UIElement In children Order By c.DesiredSize.Height Descending).ToList()
               Dim newSizes As Dictionary(Of UIElement, Size) = New Dictionary(Of UIElement, Size)
               Dim resizedHeight As Double = finalSize.Height
               Dim numericFix As Integer = 0

               Dim max As Double

               ' Example: the height is 300 and the desired heights are 200, 50 and 30. The share
               ' 300/3=100 is below 200, so that child keeps 200, leaving 100. The next share,
               ' 100/2=50, is not below 50, so the loop stops at index 1.
               For i As Integer = 0 To sortedList.Count - 1
                   max = resizedHeight / (Me.InternalChildren.Count - i)

                   If max < sortedList(i).DesiredSize.Height Then
                       Dim newSize As Size = New Size(finalSize.Width, sortedList(i).DesiredSize.Height)

                       newSizes.Add(sortedList(i), newSize)
                       resizedHeight -= newSize.Height
                   Else
                       numericFix = i

                       Exit For
                   End If
               Next

               ' From the stop index on, each remaining shorter child gets the last computed share
               ' in max. In the example, the 50 and 30 children each get 50, which fills exactly
               ' 300.
               For i As Integer = numericFix To sortedList.Count - 1
                   Dim newSize As Size = New Size(finalSize.Width, max)

                   newSizes.Add(sortedList(i), newSize)
               Next

               offset = 0

               ' Children are placed in their original order, not the sorted order, and each one's
               ' height is looked up from the computed sizes.
               For Each child As UIElement In InternalChildren
                   Dim newSize As Size = newSizes(child)
                   Dim newPos As Rect = New Rect(New Point(0, offset), newSize)

                   child.Arrange(newPos)
                   offset += newSize.Height
               Next
           End If

           Return finalSize
       End Function

   End Class
