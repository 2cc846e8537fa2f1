' A user control that shows a ProductInfo object through a BindingSource and lets the user raise
' the build or revision number of both the product and the file version after a Yes/No question.
' The ProductInfo property reads and writes the binding source's data source. Each real change
' raises ProductInfoChanged, which the class attributes name as the default binding event. The two
' button handlers change the version boxes, then write formatted strings back into the bound
' object.
Imports System.ComponentModel
Imports System.Globalization

<DefaultBindingProperty("ProductInfo")>
<DefaultEvent("ProductInfoChanged")>
Public Class ControlProductInfo

    <Browsable(False)>
    <Bindable(True)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ProductInfo As ProductInfo
        Get
            ' Nothing is returned both with no source and when the source holds only the type, as
            ' the setter leaves it for a null value.
            If ProductInfoBindingSource.DataSource Is Nothing Then
                Return Nothing
            End If
            If Not TypeOf ProductInfoBindingSource.DataSource Is ProductInfo Then
                Return Nothing
            End If

            Return CType(ProductInfoBindingSource.DataSource, ProductInfo)
        End Get
        Set(value As ProductInfo)
            ' Only a different value replaces the source and raises the event.
            If Not Equals(ProductInfo, value) Then
                If value Is Nothing Then
                    ' Giving the type instead of Nothing keeps the item type known to the binding
                    ' source, so bound fields stay bound while empty.
                    ProductInfoBindingSource.DataSource = GetType(ProductInfo)
                Else
                    ProductInfoBindingSource.DataSource = value
                End If
                OnProductInfoChanged()
            End If
        End Set
    End Property

    Private Sub cmdBuildNumberIncrease_Click(sender As Object, e As EventArgs) Handles cmdBuildNumberIncrease.Click
        If MessageBox.Show(ResMngr.Get("QuestionBuildNumberIncrease"),
                           ResMngr.Get("QuestionBuildNumberIncreaseTitle"),
                           MessageBoxButtons.YesNo,
                           MessageBoxIcon.Question) = DialogResult.Yes Then
            ' Checked after the question, so the question shows even with no object bound.
            If ProductInfo Is Nothing Then Return
            vbxProductVersion.Version.Build += 1
            vbxFileVersion.Version.Build += 1

            ProductInfo.ProductVersionString = vbxProductVersion.Version.ToString(3, "."c, "0", "00")
            ProductInfo.FileVersionString = vbxFileVersion.Version.ToString(3, "."c, "0", "00")
        End If
    End Sub

    Private Sub cmdRevisionIncrease_Click(sender As Object, e As EventArgs) Handles cmdRevisionIncrease.Click
        If MessageBox.Show(ResMngr.Get("QuestionRevisionNumberIncrease"),
                           ResMngr.Get("QuestionRevisionNumberIncreaseTitle"),
                           MessageBoxButtons.YesNo,
                           MessageBoxIcon.Question) = DialogResult.Yes Then
            If ProductInfo Is Nothing Then Return
            vbxProductVersion.Version.Revision += 1
            vbxFileVersion.Version.Revision += 1

            ' Revision is appended as a two-digit number, e.g. 7 becomes "07".
            ProductInfo.ProductVersionString = vbxProductVersion.Version.ToString(2, "."c, "0", "00") & "." & vbxProductVersion.Version.Revision.ToString("00", CultureInfo.CurrentCulture)
            ProductInfo.FileVersionString = vbxFileVersion.Version.ToString(2, "."c, "0", "00") & "." & vbxFileVersion.Version.Revision.ToString("00", CultureInfo.CurrentCulture)
        End If
    End Sub

    Public Event ProductInfoChanged As EventHandler

    ''' <summary>
    ''' Overridable so derived controls can react before or instead of raising the event.
    ''' </summary>
    Protected Overridable Sub OnProductInfoChanged()
        RaiseEvent ProductInfoChanged(Me, EventArgs.Empty)
    End Sub

End Class
