Imports System.ComponentModel
Imports Ixtelix.Core
Imports Xunit

''' <summary>
''' Each property is stored in the base class under its name through GetData/SetData, with "" and 0
''' as defaults. This is what lets the base class track changes, cancel edits and reject changes.
''' </summary>
Public Class Person
    Inherits EditableObjectExtended

    Public Property Name As String
        Get
            Return GetData(Of String)("Name", "")
        End Get
        Set(value As String)
            SetData("Name", value)
        End Set
    End Property

    Public Property Age As Integer
        Get
            Return GetData("Age", 0)
        End Get
        Set(value As Integer)
            SetData("Age", value)
        End Set
    End Property

    ''' <summary>
    ''' The name error is tied to the "Name" column and the age error to the whole object. The
    ''' function returns True in both cases; the errors are read back later through the indexer,
    ''' Error and ErrorMsgs.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean
        If String.IsNullOrEmpty(Name) Then SetColumnError("Name fehlt", "Name")
        If Age < 0 Then SetError("Alter ungültig")
        Return True
    End Function
End Class

Public Class People
    Inherits EditableObjectsExtended(Of Person)
    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor to rebuild the list.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(list As IEnumerable(Of Person))
        MyBase.New(list)
    End Sub
End Class

Public Class EditableObjectTests
    <Fact>
    Public Sub CancelEditRestoresValuesAndHasChanges()
        Dim p As New Person With {.Name = "A"}
        ' AcceptChanges makes "A" the committed state, so HasChanges starts out False.
        p.AcceptChanges()
        Dim changed As New List(Of String)
        AddHandler p.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
        p.BeginEdit()
        p.Name = "B"
        Assert.True(p.HasChanges)
        p.CancelEdit()
        Assert.Equal("A", p.Name)
        Assert.False(p.HasChanges)
        ' The set raises "Name", and CancelEdit then raises an empty property name, which stands
        ' for all properties.
        Assert.Equal({"Name", ""}, changed)
    End Sub

    <Fact>
    Public Sub AcceptAndRejectChanges()
        Dim p As New Person With {.Name = "A", .Age = 3}
        ' An object counts as new until its first AcceptChanges.
        Assert.True(p.IsNew)
        Dim committed As ChangesCommittedEventArgs = Nothing
        AddHandler p.AcceptChangesCommitted, Sub(s, e) committed = e
        p.AcceptChanges()
        Assert.False(p.IsNew)
        Assert.False(p.HasChanges)
        Assert.Equal(CommittedAction.Accept, committed.Action)
        ' The committed event reports the object's changes as they stood when it was accepted,
        ' which here is True.
        Assert.True(committed.HasChanges)

        p.Name = "B"
        p.Age = 4
        ' Both properties go back to the values accepted earlier, "A" and 3.
        p.RejectChanges()
        Assert.Equal("A", p.Name)
        Assert.Equal(3, p.Age)
        Assert.False(p.HasChanges)
    End Sub

    <Fact>
    Public Sub RaiseChangedEventsOffSuppressesEventsButKeepsHasChanges()
        Dim p As New Person
        p.AcceptChanges()
        Dim raised = False
        AddHandler p.PropertyChanged, Sub(s, e) raised = True
        ' RaiseChangedEvents is shared by all instances, so the Finally block turns it back on to
        ' keep other code receiving events.
        EditableObject.RaiseChangedEvents = False
        Try
            p.Name = "X"
        Finally
            EditableObject.RaiseChangedEvents = True
        End Try
        Assert.False(raised)
        Assert.True(p.HasChanges)
    End Sub

    <Fact>
    Public Sub ValidationErrors()
        ' No explicit validation call is needed: the errors from the empty name and Age -1 are
        ' already present.
        Dim p As New Person With {.Age = -1}
        Assert.True(p.HasErrors)
        Assert.Equal("Name fehlt", p("Name"))
        ' Error puts the object-level message first and then the column message, one per line.
        ' Replace evens out the line break so the comparison holds on any platform.
        Assert.Equal("Alter ungültig" & vbCrLf & "Name fehlt", p.Error.Replace(Environment.NewLine, vbCrLf))
        Dim all As New ErrorMsgDictionary
        ' Messages from several objects are collected into one dictionary and rendered as a single
        ' text.
        all.AddRange(p.ErrorMsgs)
        all.AddRange(New Person With {.Age = 1}.ErrorMsgs)
        Assert.Equal(2, all.Count)
        Assert.Contains("Name fehlt", all.CreateErrorText())
        p.Name = "N" : p.Age = 1
        Assert.False(p.HasErrors)
        ' A column without an error reads as "" rather than Nothing.
        Assert.Equal("", p("Name"))
    End Sub

    <Fact>
    Public Sub CollectionTracksAddRemoveAndChildChanges()
        Dim a As New Person With {.Name = "A"}, b As New Person With {.Name = "B"}
        a.AcceptChanges() : b.AcceptChanges()
        ' A list built from items that were already accepted starts without changes.
        Dim list As New People({a, b})
        Assert.False(list.HasChanges)

        list.Add(New Person With {.Name = "C"})
        Assert.True(list.HasChanges)
        ' RejectChanges on the list removes the item that was added since the last accept.
        list.RejectChanges()
        Assert.Equal(2, list.Count)
        Assert.False(list.HasChanges)

        ' A change in one child makes the whole list report changes, and the list's AcceptChanges
        ' accepts the children as well.
        a.Name = "A2"
        Assert.True(list.HasChanges)
        list.AcceptChanges()
        Assert.False(list.HasChanges)
        Assert.False(a.HasChanges)
    End Sub

    <Fact>
    Public Sub MultiColumnSort()
        Dim list As New People({New Person With {.Name = "B", .Age = 1}, New Person With {.Name = "A", .Age = 2}, New Person With {.Name = "B", .Age = 3}})
        ' Columns are separated by commas, may be written in brackets, and each may take DESC.
        ' Name sorts ascending and ties go by Age descending, giving A2, B3, B1.
        list.Sort = "[Name], Age DESC"
        list.ApplySort()
        Assert.Equal({"A2", "B3", "B1"}, list.Select(Function(p) p.Name & p.Age).ToArray())
        ' Assigning Sort re-sorts the list at once, without calling ApplySort.
        list.Sort = "Age"
        Assert.Equal({1, 2, 3}, list.Select(Function(p) p.Age).ToArray())
        list.Sort = "Age DESC"
        Assert.Equal({3, 2, 1}, list.Select(Function(p) p.Age).ToArray())
        ' A replaced item leaves the add order with its removal.
        list(0) = New Person With {.Name = "C", .Age = 4}
        list.RemoveAt(0)
        ' An empty Sort returns the list to the order in which items were added. After the
        ' descending sort, B3 stood first; it was replaced by C4, which was then removed, so only
        ' B1 and A2 remain.
        list.Sort = ""
        Assert.Equal({"B1", "A2"}, list.Select(Function(p) p.Name & p.Age).ToArray())
    End Sub

    <Fact>
    Public Sub XmlRoundTrip()
        Dim ser As New Xml.Serialization.XmlSerializer(GetType(People))
        Dim sw As New IO.StringWriter
        ser.Serialize(sw, New People({New Person With {.Name = "A", .Age = 2}}))
        Dim back = DirectCast(ser.Deserialize(New IO.StringReader(sw.ToString())), People)
        Assert.Equal("A", back(0).Name)
        Assert.Equal(2, back(0).Age)
        ' Items read back from XML count as new until the list accepts them.
        back.AcceptChanges()
        Assert.False(back.HasChanges)
        Assert.False(back(0).IsNew)
    End Sub

    <Fact>
    Public Sub HasChangesEventManagerDeliversUntilRemoved()
        Dim p As New Person
        Dim received As New List(Of Boolean)
        Dim handler As EventHandler(Of HasChangesEventArgs) = Sub(s, e) received.Add(e.HasChanges)
        ' The handler receives True for the first change and False after AcceptChanges. Once it is
        ' removed, the change to "Y" delivers nothing.
        HasChangesEventManager.AddHandler(p, handler)
        p.Name = "X"
        p.AcceptChanges()
        HasChangesEventManager.RemoveHandler(p, handler)
        p.Name = "Y"
        Assert.Equal({True, False}, received)
    End Sub
End Class
