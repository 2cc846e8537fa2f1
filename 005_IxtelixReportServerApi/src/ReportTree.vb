' Wraps one row of the report tree table as a group node in a hierarchy whose children are further
' ReportTree rows and Report rows. Column values go through the base row object's GetRowValue and
' SetRowValue, while the child collections and the parent node are created on first use and cached
' with GetRelObject and SetRelObject. DisplayName chooses one of four language columns from the
' manager's DisplayLanguage and caches the result until the language or a description column
' changes. OnPropertyChanged carries changes along the tree: security and root values flow down to
' child groups and reports, and favourite changes move up to the parent. Nodes is filled once on
' first access and has to be rebuilt through ResetNodes after the children change.
Imports Ixtelix.Data
Imports Ixtelix.Windows.Tools
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Ixtelix.Data.Types
Imports Ixtelix.ReportServer.Dal

''' <summary>
''' Maps the class to the tree table and sorts by NodeSortNbr by default. Concurrent changes are
''' resolved by overwriting, and filtering runs on the client rather than on the server.
''' </summary>
<DisplayName("Treeview"), _
Description("Tabelle: tblASReportTree. Table keeping the treeviewstructur as well as the naming of the groups"), _
GridEditable(False), _
EntityClassMetadata(TableName:="tblASReportTree", DataTableName:="ReportTree", ConflictOption:=System.Data.ConflictOption.OverwriteChanges, FilteringOnServer:=False, DefaultSort:="NodeSortNbr")> _
Public Class ReportTree
    Inherits DataRowObject(Of ReportServerManager)
    Implements IReportTreeNode

    ''' <summary>
    ''' Cached name in the current display language. It is cleared when a description column changes
    ''' or when the manager's language differs from lastLanguage.
    ''' </summary>
    Private _displayName As String
    ''' <summary>
    ''' Language code used the last time InitDisplayName ran. It starts as the Char default value,
    ''' so the first call with a manager whose language differs from that value resets the cache.
    ''' </summary>
    Private lastLanguage As Char

#Region " Constructors "

    Public Sub New()
    End Sub

#End Region

#Region " Relationships "

    <DisplayName("Reporte"), Browsable(False)>
    Public ReadOnly Property Reports As Reports
        Get
            ' Creates the reports collection for this node with the current manager on first
            ' access and stores it under "Reports". Later calls return that same cached instance.
            If Me.GetRelObject(Of Reports)("Reports") Is Nothing Then
                Me.SetRelObject("Reports", New Reports(Me.Manager, Me))
            End If
            Return Me.GetRelObject(Of Reports)("Reports")
        End Get
    End Property

    <DisplayName("Treeview"), Browsable(False)>
    Public ReadOnly Property ReportTrees As ReportTrees
        Get
            ' Uses the same lazy pattern for the group collection. Nodes, the favourite methods
            ' and the security and root propagation in OnPropertyChanged all treat these groups as
            ' this node's children.
            If Me.GetRelObject(Of ReportTrees)("ReportTrees") Is Nothing Then
                Me.SetRelObject("ReportTrees", New ReportTrees(Me.Manager, Me))
            End If
            Return Me.GetRelObject(Of ReportTrees)("ReportTrees")
        End Get
    End Property

#End Region

#Region " Properties "

    <DisplayName("Key"), _
   Description("Feld: Key. <caption=Key> <fielduse=hidden> <prompt=> <sort=1>"), _
   Display(Name:="Key", ShortName:="Key", Order:=1, AutoGenerateField:=False, AutoGenerateFilter:=False), _
   EntityMemberMetadata(FieldName:="Key", Usage:=Usage.Hidden, NoSearch:=True, NoFilter:=True, IsPrimaryKey:=True), _
   Editable(True), Browsable(False)>
    Public Property Key As System.Guid
        Get
            ' Primary key of the row. Report looks up its report by this value, and FindNode
            ' matches children against it.
            Return MyBase.GetRowValue(Of System.Guid)("Key")
        End Get
        Set(value As System.Guid)
            MyBase.SetRowValue(Of System.Guid)("Key", value)
        End Set
    End Property

    <DisplayName("Standard/Benutzerdefiniert"), _
      Description("Feld: NodeSecurity. as example 1=internal; 2=editeable <caption=Standard/Benutzerdefiniert> <fielduse=view> <prompt=Aenderbar oder intern> <sort=2>"), _
      Display(Name:="Standard/Benutzerdefiniert", Description:="as example 1=internal; 2=editeable", ShortName:="Standard/Benutzerdefiniert", Prompt:="Aenderbar oder intern", Order:=2, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="NodeSecurity", Usage:=Usage.View), _
      Editable(False), Browsable(True)>
    Public Property NodeSecurity As Integer
        Get
            ' Returns 2 when the row holds no value. TreeType and the report synchronisation
            ' compare this number with ReportTreeNodeSecurity values.
            Return MyBase.GetRowValue(Of Integer)("NodeSecurity", 2)
        End Get
        Set(value As Integer)
            MyBase.SetRowValue(Of Integer)("NodeSecurity", value)
        End Set
    End Property

    <DisplayName("Vaterknoten"), _
      Description("Feld: ParentNodeKey. Wenn es ein Root-Knoten ist wird NULL gespeichert <caption=Vaterknoten> <fielduse=view> <prompt=Uebergordneter Knoten> <sort=3>"), _
      Display(Name:="Vaterknoten", Description:="Wenn es ein Root-Knoten ist wird NULL gespeichert", ShortName:="Vaterknoten", Prompt:="Uebergordneter Knoten", AutoGenerateField:=False, AutoGenerateFilter:=False), _
      EntityMemberMetadata(FieldName:="ParentNodeKey", Usage:=Usage.View, NoSearch:=True, NoFilter:=True, IsForeignKey:=True, PkTableName:="tblASReportTree", PkFieldName:="Key"), _
      Editable(False), Browsable(False)>
    Public Property ParentNodeKey As System.Guid
        Get
            ' IsRoot treats Guid.Empty here as the mark of a root node.
            Return MyBase.GetRowValue(Of System.Guid)("ParentNodeKey")
        End Get
        Set(value As System.Guid)
            ' Unlike the other setters, this one also passes the relation name "ParentNode" to the
            ' setter together with the key.
            Me.SetRowValue(Of System.Guid)("ParentNodeKey", value, "ParentNode")
        End Set
    End Property

    <DisplayName("Vaterknoten"), _
      Description("Feld: ParentNodeKey. Wenn es ein Root-Knoten ist wird NULL gespeichert <caption=Vaterknoten> <fielduse=view> <prompt=Uebergordneter Knoten> <sort=3>"), _
      Display(Name:="Vaterknoten", Description:="Wenn es ein Root-Knoten ist wird NULL gespeichert", ShortName:="Vaterknoten", Prompt:="Uebergordneter Knoten", Order:=3, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="ParentNodeKey", Usage:=Usage.View, NoSearch:=True, IsForeignKey:=True, PkTableName:="tblASReportTree", PkFieldName:="Key"), _
      Editable(False), Browsable(True)>
    Public ReadOnly Property ParentNode As ReportTree
        Get
            ' Searches the manager's ReportTrees for the row whose Key equals ParentNodeKey and
            ' caches the result. With no manager nothing is cached and Nothing is returned. When
            ' no parent is found, for example on a root node, the cache stays empty, so the search
            ' runs again on every access.
            If Me.GetRelObject(Of ReportTree)("ParentNode") Is Nothing Then
                If Manager Is Nothing Then
                    Return Nothing
                End If
                Me.SetRelObject("ParentNode", Manager.ReportTrees.FindItem("Key", Me.ParentNodeKey))
            End If
            Return Me.GetRelObject(Of ReportTree)("ParentNode")
        End Get
    End Property

    <DisplayName("Eintragstyp"), _
      Description("Feld: NodeType. as example 1=Group;2=Report <caption=Eintragstyp> <fielduse=edit> <prompt=view> <sort=4>"), _
      Display(Name:="Eintragstyp", Description:="as example 1=Group;2=Report", ShortName:="Eintragstyp", Prompt:="view", Order:=4, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="NodeType", Usage:=Usage.Edit), _
      Editable(True), Browsable(True)>
    Public Property NodeType As Integer
        Get
            Return MyBase.GetRowValue(Of Integer)("NodeType", 0)
        End Get
        Set(value As Integer)
            MyBase.SetRowValue(Of Integer)("NodeType", value)
        End Set
    End Property

    <DisplayName("Knotennummer"), _
      Description("Feld: NodeNbr. ID of the node <caption=Knotennummer> <fielduse=view> <prompt=Knotennummer> <sort=5>"), _
      Display(Name:="Knotennummer", Description:="ID of the node", ShortName:="Knotennummer", Prompt:="Knotennummer", Order:=5, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="NodeNbr", Usage:=Usage.View, IsUnique:=True), _
      Editable(False), Browsable(True)>
    Public Property NodeNbr As Integer
        Get
            Return MyBase.GetRowValue(Of Integer)("NodeNbr", 0)
        End Get
        Set(value As Integer)
            MyBase.SetRowValue(Of Integer)("NodeNbr", value)
        End Set
    End Property

    <DisplayName("Ebene"), _
      Description("Feld: NodeLevel. <caption=Ebene> <fielduse=view> <prompt=Ebene des Knotens> <sort=6>"), _
      Display(Name:="Ebene", ShortName:="Ebene", Prompt:="Ebene des Knotens", Order:=6, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="NodeLevel", Usage:=Usage.View), _
      Editable(False), Browsable(True)>
    Public Property NodeLevel As Integer
        Get
            ' Each change to this column also raises Level, through OnPropertyChanged.
            Return MyBase.GetRowValue(Of Integer)("NodeLevel", 0)
        End Get
        Set(value As Integer)
            MyBase.SetRowValue(Of Integer)("NodeLevel", value)
        End Set
    End Property

    <DisplayName("Vaterknoten Nr"), _
      Description("Feld: NodeFather. <caption=Vaterknoten Nr> <fielduse=view> <prompt=Uebergordneter Ktoten> <sort=7>"), _
      Display(Name:="Vaterknoten Nr", ShortName:="Vaterknoten Nr", Prompt:="Uebergordneter Ktoten", Order:=7, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="NodeFather", Usage:=Usage.View), _
      Editable(False), Browsable(True)>
    Public Property NodeFather As Integer
        Get
            Return MyBase.GetRowValue(Of Integer)("NodeFather", 0)
        End Get
        Set(value As Integer)
            MyBase.SetRowValue(Of Integer)("NodeFather", value)
        End Set
    End Property

    <DisplayName("Root"), _
      Description("Feld: NodeRoot. <caption=Root> <fielduse=view> <prompt=Oberster KntoenRoot> <sort=8>"), _
      Display(Name:="Root", ShortName:="Root", Prompt:="Oberster KntoenRoot", Order:=8, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="NodeRoot", Usage:=Usage.View), _
      Editable(False), Browsable(True)>
    Public Property NodeRoot As Integer
        Get
            ' Each change here is copied to all child groups, and from there further down the
            ' subtree.
            Return MyBase.GetRowValue(Of Integer)("NodeRoot", 0)
        End Get
        Set(value As Integer)
            MyBase.SetRowValue(Of Integer)("NodeRoot", value)
        End Set
    End Property

    <DisplayName("Icon-ID"), _
      Description("Feld: NodeIcon. Number of the picrustype e.g. 1=app pic; 2=group pic;3=report pic internal;4=report pic userreports, etc. <caption=Icon-ID> <fielduse=view> <prompt=Bild ID> <sort=9>"), _
      Display(Name:="Icon-ID", Description:="Number of the picrustype e.g. 1=app pic; 2=group pic;3=report pic internal;4=report pic userreports, etc.", ShortName:="Icon-ID", Prompt:="Bild ID", Order:=9, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="NodeIcon", Usage:=Usage.View), _
      Editable(False), Browsable(True)>
    Public Property NodeIcon As Integer
        Get
            Return MyBase.GetRowValue(Of Integer)("NodeIcon", 0)
        End Get
        Set(value As Integer)
            MyBase.SetRowValue(Of Integer)("NodeIcon", value)
        End Set
    End Property

    <DisplayName("Sortierungsnummer"), _
      Description("Feld: NodeSortNbr. sort number for a report <caption=Sortierungsnummer> <fielduse=view> <prompt=Report Sortnummer> <sort=10>"), _
      Display(Name:="Sortierungsnummer", Description:="sort number for a report", ShortName:="Sortierungsnummer", Prompt:="Report Sortnummer", Order:=10, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="NodeSortNbr", Usage:=Usage.View), _
      Editable(False), Browsable(True)>
    Public Property NodeSortNbr As Integer
        Get
            Return MyBase.GetRowValue(Of Integer)("NodeSortNbr", 0)
        End Get
        Set(value As Integer)
            MyBase.SetRowValue(Of Integer)("NodeSortNbr", value)
        End Set
    End Property

    <DisplayName("Gruppenname D"), _
      Description("Feld: NodeDescD. Groupname in german <caption=Gruppenname D> <fielduse=edit> <prompt=Gruppenname Deutsch> <sort=11>"), _
      Display(Name:="Gruppenname D", Description:="Groupname in german", ShortName:="Gruppenname D", Prompt:="Gruppenname Deutsch", Order:=11, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="NodeDescD", Usage:=Usage.Edit, MaxLength:=100), _
      Editable(True), Browsable(True)>
    Public Property NodeDescD As String
        Get
            ' Returns an empty string when the column has no value. DisplayName falls back to this
            ' German column when there is no manager, and for non-admin users when the selected
            ' language column is blank.
            Return MyBase.GetRowValue(Of String)("NodeDescD", "")
        End Get
        Set(value As String)
            MyBase.SetRowValue(Of String)("NodeDescD", value)
        End Set
    End Property

    <DisplayName("Gruppenname F"), _
      Description("Feld: NodeDescF. Groupname in french <caption=Gruppenname F> <fielduse=edit> <prompt=Gruppenname Franz> <sort=12>"), _
      Display(Name:="Gruppenname F", Description:="Groupname in french", ShortName:="Gruppenname F", Prompt:="Gruppenname Franz", Order:=12, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="NodeDescF", Usage:=Usage.Edit, MaxLength:=100), _
      Editable(True), Browsable(True)>
    Public Property NodeDescF As String
        Get
            Return MyBase.GetRowValue(Of String)("NodeDescF", "")
        End Get
        Set(value As String)
            MyBase.SetRowValue(Of String)("NodeDescF", value)
        End Set
    End Property

    <DisplayName("Gruppenname I"), _
      Description("Feld: NodeDescI. Groupname in italian <caption=Gruppenname I> <fielduse=edit> <prompt=Gruppenname Ital.> <sort=13>"), _
      Display(Name:="Gruppenname I", Description:="Groupname in italian", ShortName:="Gruppenname I", Prompt:="Gruppenname Ital.", Order:=13, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="NodeDescI", Usage:=Usage.Edit, MaxLength:=100), _
      Editable(True), Browsable(True)>
    Public Property NodeDescI As String
        Get
            Return MyBase.GetRowValue(Of String)("NodeDescI", "")
        End Get
        Set(value As String)
            MyBase.SetRowValue(Of String)("NodeDescI", value)
        End Set
    End Property

    <DisplayName("Gruppenname E"), _
      Description("Feld: NodeDescE. Groupname in english <caption=Gruppenname E> <fielduse=edit> <prompt=Gruppenname Englisch> <sort=14>"), _
      Display(Name:="Gruppenname E", Description:="Groupname in english", ShortName:="Gruppenname E", Prompt:="Gruppenname Englisch", Order:=14, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="NodeDescE", Usage:=Usage.Edit, MaxLength:=100), _
      Editable(True), Browsable(True)>
    Public Property NodeDescE As String
        Get
            Return MyBase.GetRowValue(Of String)("NodeDescE", "")
        End Get
        Set(value As String)
            MyBase.SetRowValue(Of String)("NodeDescE", value)
        End Set
    End Property

    <DisplayName("Aenderungsdatum"), _
      Description("Feld: DateEdited. <caption=Aenderungsdatum> <fielduse=view> <prompt=Aenderungsdatum> <sort=16>"), _
      Display(Name:="Aenderungsdatum", ShortName:="Aenderungsdatum", Prompt:="Aenderungsdatum", Order:=16, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="DateEdited", Usage:=Usage.View), _
      Editable(False), Browsable(True)>
    Public ReadOnly Property DateEdited As System.DateTime
        Get
            ' Read-only in this class. A fixed fallback date is returned when the column is empty.
            Return MyBase.GetRowValue(Of System.DateTime)("DateEdited", #1/1/1900#)
        End Get
    End Property

    <DisplayName("Erfasser"), _
      Description("Feld: UserEdited. <caption=Erfasser> <fielduse=view> <prompt=Erfasser> <sort=17>"), _
      Display(Name:="Erfasser", ShortName:="Erfasser", Prompt:="Erfasser", Order:=17, AutoGenerateField:=True, AutoGenerateFilter:=True), _
      EntityMemberMetadata(FieldName:="UserEdited", Usage:=Usage.View, MaxLength:=25), _
      Editable(False), Browsable(True)>
    Public ReadOnly Property UserEdited As String
        Get
            ' Returns "sys" when the column holds no value.
            Return MyBase.GetRowValue(Of String)("UserEdited", "sys")
        End Get
    End Property

#Region " Work-around for faulty user code "

    ''' <summary>
    ''' Marked obsolete with the error flag set to False, so existing callers still compile and only
    ''' get a warning.
    ''' </summary>
    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbCrLf & "Please use the ""Manager"" property from now on!", False),
     Browsable(False), [ReadOnly](True)>
    Public ReadOnly Property ReportServerManager As ReportServerManager
        Get
            ' Returns exactly the same object as Manager.
            Return Me.Manager
        End Get
    End Property

#End Region

    <Browsable(True), [ReadOnly](True)>
    Public ReadOnly Property Myself As ReportTree
        Get
            Return Me
        End Get
    End Property

#End Region

#Region " IReportTreeNode Implementation "

    Public ReadOnly Property Report As Report
        Get
            ' Returns the first report whose ReportTreeKey equals this node's Key, or Nothing if
            ' there is none. It reads Manager.Reports directly, so it needs a manager to be set.
            Return Manager.Reports.FindItem("ReportTreeKey", Key)
        End Get
    End Property

    Private ReadOnly Property IReportTreeNodeKey As System.Guid Implements IReportTreeNode.Key
        Get
            ' Private explicit implementation that maps the interface's Key to the row's Guid Key.
            Return Key
        End Get
    End Property

    Public Property DisplayName As String Implements IReportTreeNode.DisplayName
        Get
            ' Refreshes the cache first, so that a change of the manager's language is picked up
            ' before the value is read.
            InitDisplayName()
            ' If the chosen language column is blank, non-admin users get the German column
            ' instead, while admin mode returns the blank value unchanged. Example: with language
            ' F and an empty NodeDescF, a normal user sees NodeDescD and an admin sees an empty
            ' name.
            If String.IsNullOrWhiteSpace(_displayName) AndAlso Not Me.IsAdminMode() Then
                Return NodeDescD
            End If
            Return _displayName
        End Get
        Set(value As String)
            ' If the value is unchanged, nothing is written and no notification is raised.
            If Object.Equals(_displayName, value) Then Return
            OnPropertyChanging("DisplayName")
            ' Writes the new name into the column of the current display language, or into the
            ' German column when there is no manager. If the column write raises its own change
            ' notification, the override clears _displayName, so the cache is assigned only after
            ' the write.
            If Manager Is Nothing Then
                NodeDescD = value
            Else
                Select Case Manager.DisplayLanguage
                    Case "E"c : Me.NodeDescE = value
                    Case "F"c : Me.NodeDescF = value
                    Case "I"c : Me.NodeDescI = value
                    Case Else : Me.NodeDescD = value
                End Select
            End If
            _displayName = value
            MyBase.OnPropertyChanged("DisplayName")
        End Set
    End Property

    ''' <summary>
    ''' Combined list of child groups and child reports. The same instance is returned on every
    ''' access, so bound views keep receiving its collection change events.
    ''' </summary>
    Private ReadOnly _nodes As New ObservableCollection(Of IReportTreeNode)
    Private isNodesLoaded As Boolean = False
    Public ReadOnly Property Nodes As ObservableCollection(Of IReportTreeNode)
        Get
            ' The flag is set before the list is filled, so an access to Nodes during filling
            ' returns the partly filled list instead of starting again.
            If Not isNodesLoaded Then
                isNodesLoaded = True
                _nodes.Clear()
                ' Child groups are added first and child reports after them. Within each kind, the
                ' order is the order of the underlying collection.
                For Each ch As ReportTree In Me.ReportTrees
                    _nodes.Add(ch)
                Next
                For Each ch As Report In Me.Reports
                    _nodes.Add(ch)
                Next
            End If
            Return _nodes
        End Get
    End Property

    Public ReadOnly Property IsRoot As Boolean Implements IReportTreeNode.IsRoot
        Get
            ' A node is a root exactly when ParentNodeKey is Guid.Empty.
            If Me.ParentNodeKey = Guid.Empty Then Return True
            Return False
        End Get
    End Property

    Public Property TreeType As ReportTreeType Implements IReportTreeNode.TreeType
        Get
            ' Only UserReadOnly maps to DefaultTree. Every other security value, including the
            ' default of 2, counts as UserTree.
            Select Case Me.NodeSecurity
                Case ReportTreeNodeSecurity.UserReadOnly : Return ReportTreeType.DefaultTree
                Case Else : Return ReportTreeType.UserTree
            End Select
        End Get
        Set(value As ReportTreeType)
            ' DefaultTree sets UserReadOnly, and any other tree type sets UserEditable. If the
            ' security already matches, nothing happens. Writing NodeSecurity also starts the
            ' propagation to child groups and reports in OnPropertyChanged.
            Select Case value
                Case ReportTreeType.DefaultTree
                    If Me.NodeSecurity = ReportTreeNodeSecurity.UserReadOnly Then Exit Select
                    Me.OnPropertyChanging("TreeType")
                    Me.NodeSecurity = ReportTreeNodeSecurity.UserReadOnly
                    Me.OnPropertyChanged("TreeType")
                Case Else
                    If Me.NodeSecurity = ReportTreeNodeSecurity.UserEditable Then Exit Select
                    Me.OnPropertyChanging("TreeType")
                    Me.NodeSecurity = ReportTreeNodeSecurity.UserEditable
                    Me.OnPropertyChanged("TreeType")
            End Select
        End Set
    End Property

    Public ReadOnly Property Level As Integer Implements IReportTreeNode.Level
        Get
            Return Me.NodeLevel
        End Get
    End Property

    Public ReadOnly Property IsReport As Boolean Implements IReportTreeNode.IsReport
        Get
            ' A group node is never a report.
            Return False
        End Get
    End Property

    Public ReadOnly Property IsHidden As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The image of the group in the tree (006 ReportTreesControl), a pack URI into the UI assembly.
    ''' </summary>
    Public ReadOnly Property ImgPath As String
        Get
            ' Every group shows the same fixed image resource.
            Return "pack://application:,,,/Ixtelix.ReportServer.UI;component/Resources/Images/Group.png"
        End Get
    End Property

    Public ReadOnly Property IsFavorite As Boolean Implements IReportTreeNode.IsFavorite
        Get
            ' True if any entry of Nodes or of Reports is a favourite. Child groups answer through
            ' their own IsFavorite, so the check reaches every level. Example: a group with no
            ' reports and one subgroup holding a favourite report returns True.
            If Nodes.Where(Function(itm As IReportTreeNode) itm.IsFavorite).Count <= 0 AndAlso
                Reports.Where(Function(itm As Report) itm.IsFavorite).Count <= 0 Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Searches only the direct children in Nodes, by Key. It returns Object, so the match can be
    ''' either a ReportTree or a Report, and a null argument gives Nothing.
    ''' </summary>
    Public Function FindNode(node As IReportTreeNode) As Object
        If node Is Nothing Then Return Nothing
        Return Nodes.Where(Function(itm As IReportTreeNode) itm.Key = node.Key).FirstOrDefault
    End Function

    Public Function FindNode(nodeKey As System.Guid) As Object
        ' An empty key is rejected at once and gives Nothing instead of being matched.
        If nodeKey = Guid.Empty Then Return Nothing
        Return Nodes.Where(Function(itm As IReportTreeNode) itm.Key = nodeKey).FirstOrDefault
    End Function

    ''' <summary>
    ''' Resets the subgroups already loaded into _nodes first, so the whole subtree is reloaded. It
    ''' then empties this list, marks it for reloading and raises "Nodes", so that bound views read
    ''' the property again and trigger the rebuild.
    ''' </summary>
    Public Sub ResetNodes()
        For Each ch As IReportTreeNode In _nodes
            Dim childTree As ReportTree = TryCast(ch, ReportTree)
            If childTree IsNot Nothing Then
                childTree.ResetNodes()
            End If
        Next
        _nodes.Clear()
        isNodesLoaded = False
        Me.OnPropertyChanged("Nodes")
    End Sub

    Public Overrides Function ToString() As String
        ' Uses DisplayName, so the language selection and the German fallback apply here too.
        Return Me.DisplayName
    End Function

#End Region

#Region " Methods "

#Region " Property Changed Logic "

    ''' <param name="propertyName">Property name which was changed</param>
    Protected Overrides Sub OnPropertyChanged(propertyName As String)
        ' The base notification is raised first, and the effects derived from the change follow
        ' afterwards.
        MyBase.OnPropertyChanged(propertyName)

        Select Case propertyName
            Case "NodeDescD", "NodeDescF", "NodeDescI", "NodeDescE"
                ' Clears the cached name so the next DisplayName read picks the column again, then
                ' announces DisplayName.
                _displayName = Nothing
                MyBase.OnPropertyChanged("DisplayName")
            Case "ParentNodeKey"
                ' Once a parent is found, the node takes over the parent's security and root
                ' values. Both assignments pass through this method again and so reach this node's
                ' own children. Without a parent nothing is copied.
                If Me.ParentNode Is Nothing Then Exit Select
                Me.NodeSecurity = Me.ParentNode.NodeSecurity
                Me.NodeRoot = Me.ParentNode.NodeRoot
            Case "NodeSecurity"
                ' TreeType is derived from NodeSecurity, so listeners are told that it changed as
                ' well.
                MyBase.OnPropertyChanged("TreeType")
                'sync reports
                For Each rp As Report In Me.Reports
                    ' Reports under a UserReadOnly node become system reports, and any other
                    ' security value clears that flag.
                    If Me.NodeSecurity = ReportTreeNodeSecurity.UserReadOnly Then
                        rp.SystemReport = True
                    Else
                        rp.SystemReport = False
                    End If
                Next
                ' Child groups get the same security, and their own notification repeats this step
                ' one level further down. Example: setting a top group to UserReadOnly flags the
                ' reports of every group below it.
                For Each rpt As ReportTree In Me.ReportTrees
                    rpt.NodeSecurity = Me.NodeSecurity
                Next
            Case "NodeRoot"
                ' The root value is passed down the subtree in the same way.
                For Each rpt As ReportTree In Me.ReportTrees
                    rpt.NodeRoot = Me.NodeRoot
                Next
            Case "NodeLevel"
                MyBase.OnPropertyChanged("Level")
            Case "IsFavorite"
                ' Favourite changes travel upward. The parent raises IsFavorite, which runs this
                ' case on the parent in turn, until a node without a parent ends the chain with
                ' Return.
                Dim parNode As ReportTree = Me.ParentNode
                If parNode Is Nothing Then Return
                parNode.UpdateFavoriteProps()
        End Select
    End Sub

#End Region

#Region " Validation "

    ''' <summary>
    ''' No checks are made, so validation always passes.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean
        Return True
    End Function

#End Region

#Region " Properties Logic "

    Private Sub InitDisplayName()
        ' Detects a change of the manager's display language since the last call and drops the
        ' cached name if there was one.
        If (Manager IsNot Nothing AndAlso lastLanguage <> Manager.DisplayLanguage) Then
            lastLanguage = Manager.DisplayLanguage
            _displayName = Nothing
        End If
        ' The name is rebuilt only when it is blank. A column that really is blank is therefore
        ' read again on every call.
        If String.IsNullOrWhiteSpace(_displayName) Then
            If Manager Is Nothing Then
                _displayName = NodeDescD
            Else
                Select Case Manager.DisplayLanguage
                    Case "E"c : _displayName = Me.NodeDescE
                    Case "F"c : _displayName = Me.NodeDescF
                    Case "I"c : _displayName = Me.NodeDescI
                    Case Else : _displayName = Me.NodeDescD
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds every report of this subtree to the favourites, depth first, and then raises
    ''' IsFavorite, which also notifies the ancestors. Each nested group raises it as well, so
    ''' ancestors are notified once for every descendant group.
    ''' </summary>
    Friend Sub AddToFavorites()
        For Each rpt As Report In Me.Reports
            rpt.AddToFavorite()
        Next
        For Each rpt As ReportTree In Me.ReportTrees
            rpt.AddToFavorites()
        Next
        OnPropertyChanged("IsFavorite")
    End Sub

    ''' <summary>
    ''' Mirror of AddToFavorites. It removes the reports of the whole subtree and notifies this node
    ''' and its ancestors in the same order.
    ''' </summary>
    Friend Sub RemoveFromFavorites()
        For Each rpt As Report In Me.Reports
            rpt.RemoveFromFavorite()
        Next
        For Each rpt As ReportTree In Me.ReportTrees
            rpt.RemoveFromFavorites()
        Next
        OnPropertyChanged("IsFavorite")
    End Sub

    ''' <summary>
    ''' Called by a child node so that this node raises IsFavorite again and passes the change on to
    ''' its own parent.
    ''' </summary>
    Friend Sub UpdateFavoriteProps()
        OnPropertyChanged("IsFavorite")
    End Sub

#End Region

#End Region

#Region " Delete Methods "

    ''' <summary>
    ''' There is no related data to delete, so the step always reports success.
    ''' </summary>
    Protected Overrides Function DeleteReferenceData() As Boolean
        Return True
    End Function

#End Region

#Region " Save Methods "

    ''' <summary>
    ''' There is no related data to save, so the step always reports success.
    ''' </summary>
    Protected Overrides Function SaveReferenceData() As Boolean
        Return True
    End Function

#End Region

End Class
