' Holds a four-part Version object in VersionBindingSource, next to four text boxes for major,
' minor, build and revision. The Version property reads and writes the binding source's
' DataSource. The control keeps a PropertyChanged handler on whichever Version instance is
' current, so both replacing the object and editing it in place raise VersionChanged. The eight
' Enabled and ReadOnly properties pass straight through to the matching text boxes and raise their
' own change events only when the value really changes.
Imports System.ComponentModel
Imports Ixtelix.Core

''' <summary>
''' Makes Version the default target for data binding and VersionChanged the default event for the
''' designer.
''' </summary>
<DefaultBindingProperty("Version")>
<DefaultEvent("VersionChanged")>
Public Class ControlVersion
    Public Sub New()
        InitializeComponent()
        VersionBindingSource.DataSource = New Version(0, 0, 0, 0)
        ' Must follow the assignment above, because the Version getter reads the handler target
        ' back from the binding source.
        AddHandler Version.PropertyChanged, AddressOf Version_PropertyChanged
    End Sub

    ''' <summary>
    ''' Hidden from the property grid and never written into designer code, so the value comes only
    ''' through binding or code at run time.
    ''' </summary>
    <SRCategory(GetType(ResMngr), NameOf(ResMngr.CatData)),
    Browsable(False),
    Bindable(True),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
    DefaultValueVersion()> Public Property Version As Version
        Get
            ' Returns Nothing when no source is set, and also when the source is not a Version,
            ' such as the Type object the setter stores for a null value.
            If VersionBindingSource.DataSource Is Nothing Then
                Return Nothing
            Else
                If Not TypeOf VersionBindingSource.DataSource Is Version Then
                    Return Nothing
                Else
                    Return DirectCast(VersionBindingSource.DataSource, Version)
                End If
            End If
        End Get
        Set(ByVal value As Version)
            ' Setting the same value again does nothing, so VersionChanged fires only on a real
            ' change.
            If Not Version = value Then
                If value Is Nothing Then
                    RemoveHandler Version.PropertyChanged, AddressOf Version_PropertyChanged 'NOTA: NON SO SE SERVA MA CE LO METTO CMQ
                    ' Stores the Version type instead of an instance, so the binding source still
                    ' has a source while the getter reports Nothing.
                    VersionBindingSource.DataSource = GetType(Version)
                Else
                    ' Detaching from the old instance first stops edits on a discarded Version
                    ' from still raising VersionChanged here.
                    If Version IsNot Nothing Then
                        RemoveHandler Version.PropertyChanged, AddressOf Version_PropertyChanged
                    End If
                    VersionBindingSource.DataSource = value
                    ' Runs after the assignment, so Version now resolves to the new value and the
                    ' handler lands on it; a later set will detach this same instance.
                    AddHandler Version.PropertyChanged, AddressOf Version_PropertyChanged
                End If
                ' Raised in both branches, so clearing the value is reported just like replacing
                ' it.
                OnVersionChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passes through to txtPrdMajor.Enabled; the DefaultValue of True matches a text box's own
    ''' default, so the designer writes the property only when it is turned off.
    ''' </summary>
    <SRCategory(GetType(ResMngr), NameOf(ResMngr.CategoryPresentation)),
    Browsable(True),
    Bindable(False),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
    DefaultValue(True)>
    Public Property EnabledMajor As Boolean
        Get
            Return txtPrdMajor.Enabled
        End Get
        Set(ByVal value As Boolean)
            ' The comparison keeps EnabledMajorChanged from firing when the state is already as
            ' requested; the Minor, Build and Revision setters below follow the same rule.
            If txtPrdMajor.Enabled <> value Then
                txtPrdMajor.Enabled = value
                OnEnabledMajorChanged()
            End If
        End Set
    End Property

    <SRCategory(GetType(ResMngr), NameOf(ResMngr.CategoryPresentation)),
    Browsable(True),
    Bindable(False),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
    DefaultValue(True)>
    Public Property EnabledMinor As Boolean
        Get
            Return txtPrdMinor.Enabled
        End Get
        Set(ByVal value As Boolean)
            If txtPrdMinor.Enabled <> value Then
                txtPrdMinor.Enabled = value
                OnEnabledMinorChanged()
            End If
        End Set
    End Property

    <SRCategory(GetType(ResMngr), NameOf(ResMngr.CategoryPresentation)),
    Browsable(True),
    Bindable(False),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
    DefaultValue(True)>
    Public Property EnabledBuild As Boolean
        Get
            Return txtPrdBuild.Enabled
        End Get
        Set(ByVal value As Boolean)
            If txtPrdBuild.Enabled <> value Then
                txtPrdBuild.Enabled = value
                OnEnabledBuildChanged()
            End If
        End Set
    End Property

    <SRCategory(GetType(ResMngr), NameOf(ResMngr.CategoryPresentation)),
    Browsable(True),
    Bindable(False),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
    DefaultValue(True)>
    Public Property EnabledRevision As Boolean
        Get
            Return txtPrdRevision.Enabled
        End Get
        Set(ByVal value As Boolean)
            If txtPrdRevision.Enabled <> value Then
                txtPrdRevision.Enabled = value
                OnEnabledRevisionChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passes through to txtPrdMajor.ReadOnly, defaulting to False like the text box itself; a
    ''' read-only field still shows its value but cannot be typed into, unlike a disabled one.
    ''' </summary>
    <SRCategory(GetType(ResMngr), NameOf(ResMngr.CategoryPresentation)),
    Browsable(True),
    Bindable(False),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
    DefaultValue(False)>
    Public Property ReadOnlyMajor As Boolean
        Get
            Return txtPrdMajor.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            If txtPrdMajor.ReadOnly <> value Then
                txtPrdMajor.ReadOnly = value
                OnReadOnlyMajorChanged()
            End If
        End Set
    End Property

    <SRCategory(GetType(ResMngr), NameOf(ResMngr.CategoryPresentation)),
    Browsable(True),
    Bindable(False),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
    DefaultValue(False)>
    Public Property ReadOnlyMinor As Boolean
        Get
            Return txtPrdMinor.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            If txtPrdMinor.ReadOnly <> value Then
                txtPrdMinor.ReadOnly = value
                OnReadOnlyMinorChanged()
            End If
        End Set
    End Property

    <SRCategory(GetType(ResMngr), NameOf(ResMngr.CategoryPresentation)),
    Browsable(True),
    Bindable(False),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
    DefaultValue(False)>
    Public Property ReadOnlyBuild As Boolean
        Get
            Return txtPrdBuild.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            If txtPrdBuild.ReadOnly <> value Then
                txtPrdBuild.ReadOnly = value
                OnReadOnlyBuildChanged()
            End If
        End Set
    End Property

    <SRCategory(GetType(ResMngr), NameOf(ResMngr.CategoryPresentation)),
    Browsable(True),
    Bindable(False),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
    DefaultValue(False)>
    Public Property ReadOnlyRevision As Boolean
        Get
            Return txtPrdRevision.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            If txtPrdRevision.ReadOnly <> value Then
                txtPrdRevision.ReadOnly = value
                OnReadOnlyRevisionChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Relays any PropertyChanged from the current Version instance as VersionChanged, so listeners
    ''' learn of in-place edits to a component, not only of a new object being assigned.
    ''' </summary>
    Private Sub Version_PropertyChanged(sender As Object, e As EventArgs)
        OnVersionChanged()
    End Sub

    ''' <summary>
    ''' Overridable so a derived control can react before raising the event, or instead of raising
    ''' it.
    ''' </summary>
    Protected Overridable Sub OnVersionChanged()
        RaiseEvent VersionChanged(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' The name follows the PropertyNameChanged pattern, which Windows Forms data binding uses to
    ''' notice that Version has changed and push the new value to the bound source.
    ''' </summary>
    Public Event VersionChanged As EventHandler

    ''' <summary>
    ''' Raised only from the EnabledMajor setter after its value has actually changed; the other
    ''' Enabled and ReadOnly raisers below work the same way for their own property.
    ''' </summary>
    Protected Overridable Sub OnEnabledMajorChanged()
        RaiseEvent EnabledMajorChanged(Me, EventArgs.Empty)
    End Sub
    Public Event EnabledMajorChanged As EventHandler

    Protected Overridable Sub OnEnabledMinorChanged()
        RaiseEvent EnabledMinorChanged(Me, EventArgs.Empty)
    End Sub
    Public Event EnabledMinorChanged As EventHandler

    Protected Overridable Sub OnEnabledBuildChanged()
        RaiseEvent EnabledBuildChanged(Me, EventArgs.Empty)
    End Sub
    Public Event EnabledBuildChanged As EventHandler

    Protected Overridable Sub OnEnabledRevisionChanged()
        RaiseEvent EnabledRevisionChanged(Me, EventArgs.Empty)
    End Sub
    Public Event EnabledRevisionChanged As EventHandler

    Protected Overridable Sub OnReadOnlyMajorChanged()
        RaiseEvent ReadOnlyMajorChanged(Me, EventArgs.Empty)
    End Sub
    Public Event ReadOnlyMajorChanged As EventHandler

    Protected Overridable Sub OnReadOnlyMinorChanged()
        RaiseEvent ReadOnlyMinorChanged(Me, EventArgs.Empty)
    End Sub
    Public Event ReadOnlyMinorChanged As EventHandler

    Protected Overridable Sub OnReadOnlyBuildChanged()
        RaiseEvent ReadOnlyBuildChanged(Me, EventArgs.Empty)
    End Sub
    Public Event ReadOnlyBuildChanged As EventHandler

    Protected Overridable Sub OnReadOnlyRevisionChanged()
        RaiseEvent ReadOnlyRevisionChanged(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Like the other seven Enabled and ReadOnly events, this one carries no data; handlers read
    ''' the new state back from the property.
    ''' </summary>
    Public Event ReadOnlyRevisionChanged As EventHandler
End Class
