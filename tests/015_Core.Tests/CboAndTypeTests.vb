Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Ixtelix.Core
Imports Xunit

''' <summary>
''' Red carries a description and Hidden is marked not browsable, so the enum item list is expected
''' to show "Rot" for Red and to leave Hidden out entirely.
''' </summary>
Public Enum Color
    None
    <Description("Rot")> Red
    <Browsable(False)> Hidden
    Green
End Enum

''' <summary>
''' Row hands its Id to the combo box as the value and its Text as the shown name, which is what
''' CboItems reads from a list of rows.
''' </summary>
Public Class Row
    Implements IComboBoxSource
    Public Property Id As Integer
    Public Property Text As String
    Public ReadOnly Property CboValueMember As Object Implements IComboBoxSource.CboValueMember
        Get
            Return Id
        End Get
    End Property
    Public ReadOnly Property CboDisplayMember As String Implements IComboBoxSource.CboDisplayMember
        Get
            Return Text
        End Get
    End Property
End Class

Public Class CboItemsTests
    <Fact>
    Public Sub ItemsFromEnum()
        Dim items As New CboItems(GetType(Color))
        Assert.Equal({"None", "Rot", "Green"}, items.Select(Function(i) i.Name).ToArray())
        ' The key is passed as Object, so the lookup goes by the item's value: the item holding
        ' Color.Red comes back with its description as its name.
        Assert.Equal("Rot", items(CObj(Color.Red)).Name)

        ' With True the first member, None, is left out. The format receives the member name as
        ' {0} and the description, or the name where there is none, as {1}. So Red gives "Red/Rot"
        ' and Green gives "Green/Green".
        Dim noDefault As New CboItems(GetType(Color), True) With {.EnumLabelFormat = "{0}/{1}"}
        ' The object initializer assigns the format only after the constructor has already built
        ' the items, so Refresh is called to build them again with it.
        noDefault.Refresh()
        Assert.Equal({"Red/Rot", "Green/Green"}, noDefault.Select(Function(i) i.Name).ToArray())
        ' Any type that is not an enum is refused with an ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() New CboItems(GetType(String)))
    End Sub

    <Fact>
    Public Sub ItemsFromListWithEmptyEntry()
        Dim rows As New List(Of Row) From {New Row With {.Id = 1, .Text = "eins"}, New Row With {.Id = 2, .Text = "zwei"}}
        ' The value 0 and the name "<keine>" form an extra empty entry, which is placed before the
        ' rows.
        Dim items As New CboItems(rows, 0, "<keine>")
        Assert.Equal({"<keine>", "eins", "zwei"}, items.Select(Function(i) i.Name).ToArray())
        Assert.Equal(2, items(CObj(2)).Value)
        ' Read through a binding source, the source keeps its position.
        Dim bs As New System.Windows.Forms.BindingSource(rows, Nothing)
        Dim fromSource As New CboItems(bs, 0, "<keine>")
        Assert.Equal({"<keine>", "eins", "zwei"}, fromSource.Select(Function(i) i.Name).ToArray())
        Assert.Equal(0, bs.Position)
    End Sub

    <Fact>
    Public Sub GenericItemsFollowObservableCollection()
        Dim rows As New ObservableCollection(Of Row) From {New Row With {.Id = 1, .Text = "eins"}}
        ' An empty name for the empty entry adds no such entry, so only the rows appear.
        Dim items As New CboItems(Of Row)(rows, Nothing, "")
        ' A row added after construction shows up in the items, so they follow the collection's
        ' change notifications.
        rows.Add(New Row With {.Id = 2, .Text = "zwei"})
        Assert.Equal({"eins", "zwei"}, items.Select(Function(i) i.Name).ToArray())
    End Sub

    <Fact>
    Public Sub CboItemsSourceBuildsListWithLocalizedDescriptions()
        ' EmptyEntryName "-" adds one entry ahead of the data, giving a count of 2 with the row at
        ' index 1.
        Dim src As New CboItemsSource With {.DataSource = New List(Of Row) From {New Row With {.Id = 7, .Text = "sieben"}}, .EmptyEntryName = "-"}
        Dim list = src.GetList()
        Assert.Equal(2, list.Count)
        Assert.Equal(7, DirectCast(list(1), CboItem).Value)
        ' The category and description are read through TypeDescriptor, as a designer's property
        ' grid would read them.
        Dim prp = TypeDescriptor.GetProperties(src)("DataSource")
        Assert.Equal("Daten", prp.Category)
        Assert.False(String.IsNullOrEmpty(prp.Description))
    End Sub
End Class

Public Class TypeHelperTests
    Public Class Address
        Public Property City As String
    End Class
    Public Class Customer
        Public Property Name As String
        Public Property Amount As Decimal
        Public Property Address As Address
    End Class

    <Fact>
    Public Sub TypeChecks()
        Assert.True(GetType(Integer?).IsNumericType)
        Assert.False(GetType(Boolean).IsNumericType)
        Assert.True(GetType(Date?).IsDateType)
        Assert.False(GetType(Integer).IsNumericWithDecimalsType)
        ' For a Date column, the value 1900-01-01 is turned into DBNull.
        Assert.Equal(DBNull.Value, TypeExtensions.CheckValue(GetType(Date), New Date(1900, 1, 1)))
        Assert.Equal("Rot", HelperFunctions.GetEnumDescription(Color.Red))
        Assert.Contains("Inner Exception:", HelperFunctions.ToLogString(New Exception("a", New ArgumentException("b"))))
    End Sub

    <Fact>
    Public Sub PropertyValuesAndCopy()
        Dim c As New Customer With {.Name = "N", .Amount = 12.375D, .Address = New Address With {.City = "Bern"}}
        Dim prps = TypeDescriptor.GetProperties(c)
        ' The dotted path is followed property by property. With Address left as Nothing, the
        ' result is Nothing and no exception is thrown.
        Assert.Equal("Bern", prps.GetPropertyValueFromPath("Address.City", c))
        Assert.Null(prps.GetPropertyValueFromPath("Address.City", New Customer))
        Dim target As New Customer With {.Name = "keep"}
        ' Property names passed after the target are left out of the copy: Name keeps "keep" while
        ' Amount is copied.
        c.CopyPropertyValues(target, "Name")
        Assert.Equal("keep", target.Name)
        Assert.Equal(12.375D, target.Amount)
    End Sub

    <Fact>
    Public Sub TextAndRounding()
        ' The result is expected to be the nearest multiple of 0.05. 12.375 × 20 = 247.5 goes up
        ' to 248, giving 12.40; 12.37 × 20 = 247.4 goes down to 247, giving 12.35.
        Assert.Equal(12.4D, 12.375D.SwissCommercialRound())
        Assert.Equal(12.35D, 12.37D.SwissCommercialRound())
        ' Nested outer parentheses are stripped layer by layer until none remain.
        Assert.Equal("a", "((a))".RemoveBrackets())
        Assert.Equal("[x]", "x".AddBrackets("["c, "]"c))
        ' Strings are quoted with single quotes and an inner quote is doubled. DBNull becomes
        ' NULL, decimals use a point, and dates become quoted ISO text with milliseconds.
        Assert.Equal("'O''Neil'", SqlSringHelper.SqlGetValueString("O'Neil", GetType(String)))
        Assert.Equal("NULL", SqlSringHelper.SqlGetValueString(DBNull.Value, GetType(Integer)))
        Assert.Equal("1.5", SqlSringHelper.SqlGetValueString(1.5D, GetType(Decimal)))
        Assert.Equal("'2024-02-03T04:05:06.000'", SqlSringHelper.SqlGetValueString(New Date(2024, 2, 3, 4, 5, 6), GetType(Date)))
    End Sub
End Class
