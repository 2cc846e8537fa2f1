Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel

Namespace PositionSaver

    ''' <summary>
    ''' One stored entry: a dotted control key with a width, plus child entries. Grid columns and
    ''' splitter distances are children of their control's entry.
    ''' </summary>
    <Serializable()> _
    <XmlType("Control")> _
    Public Class CtlState
        Implements IComparable(Of CtlState)

        ''' <summary>
        '''     Initialisiert eine neue Instanz der <see cref="CtlState" />-Klasse.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        '''     Initialisiert eine neue Instanz der <see cref="CtlState" />-Klasse
        '''     mit den übergebenen Parameter-Werten.
        ''' </summary>
        ''' <param name="name">Legt die Eigenschaft <see cref="Name" /> fest.</param>
        ''' <param name="width">Legt die Eigenschaft <see cref="Width" /> fest.</param>
        ''' <remarks></remarks>
        Friend Sub New(name As String, width As Double)
            _name = name
            _width = width
        End Sub

        ''' <summary>
        ''' Starts as "" to match DefaultValue(""), so an empty name is left out of the XML.
        ''' </summary>
        Private _name As String = ""
        ''' <summary>
        '''     Gets the name key.
        ''' </summary>
        <XmlAttribute()> _
        <DefaultValue("")> _
        Public Property Name() As String
            Get
                Return Me._name
            End Get
            Set(value As String)
                If Name <> value Then Me._name = value
            End Set
        End Property

        Private _width As Double
        ''' <summary>
        ''' Gets the width of the column.
        ''' </summary>
        <XmlAttribute()> _
        <DefaultValue(0)> _
        Public Property Width() As Double
            Get
                Return Me._width
            End Get
            Set(value As Double)
                If Width <> value Then Me._width = value
            End Set
        End Property

        Private _ctls As CtlStates
        <XmlElement()> _
        Public ReadOnly Property Controls() As CtlStates
            Get
                ' Created on first access, so Controls never returns Nothing.
                If _ctls Is Nothing Then _ctls = New CtlStates
                Return Me._ctls
            End Get
        End Property

#Region "Interne Implementierung von IComparable(Of CtlState)"
        ''' <summary>
        '''     Determines whether this <see cref="CtlState"></see> equals a given object.
        ''' </summary>
        ''' <param name="obj">The System.Object to compare.</param>
        ''' <returns>
        ''' True - Die <see cref="Name"/>-Eigenschaften beider <see cref="CtlState"/>-Objekte sind in der
        ''' aktuellen Kultur gleich (Groß-/Kleinschreibung muss also
        ''' nicht beachtet werden).
        ''' </returns>
        ''' <exception cref="ArgumentNullException">Parameter <paramref name="obj"></paramref> was null.</exception>
        Public Overrides Function Equals(obj As Object) As Boolean
            ' vgl. Microsoft-Beispiel für Equals(objA, objB) in "Object.Equals Method (Object, Object)"
            If obj Is Nothing OrElse Not (MyClass.GetType().Equals(obj.GetType())) Then
                ' A different runtime type, including a derived type, is never equal.
                Return False
            End If

            Dim other As CtlState = CType(obj, CtlState)
            ' Names match case-insensitively, e.g. "Grid1" equals "GRID1".
            Return (Me.Name.ToUpperInvariant = other.Name.ToUpperInvariant)
        End Function

        ''' <summary>
        '''     Determines whether two <see cref="CtlState"></see>-objects have the same value.
        ''' </summary>
        ''' <param name="left">First <see cref="CtlState"></see> object to compare.</param>
        ''' <param name="right">Second <see cref="CtlState"></see> object to compare.</param>
        ''' <returns>
        ''' True - Die <see cref="Name"/>-Eigenschaften beider <see cref="CtlState"/>-Objekte sind in der
        ''' aktuellen Kultur gleich (Groß-/Kleinschreibung muss also
        ''' nicht beachtet werden).
        ''' </returns>
        Public Overloads Shared Function Equals(left As Object, right As Object) As Boolean
            ' vgl. Microsoft-Beispiel für Equals(objA, objB) in "Object.Equals Method (Object, Object)"
            If right Is Nothing OrElse Not (left IsNot Nothing AndAlso left.GetType().Equals(right.GetType())) Then
                Return False
            End If

            Dim objectleft As CtlState = CType(left, CtlState)
            Dim objectright As CtlState = CType(right, CtlState)
            Return (objectleft.Name.ToUpperInvariant = objectright.Name.ToUpperInvariant)
        End Function

        ''' <summary>
        '''     Serves as a hash function for a particular type, suitable for use in hashing
        '''     algorithms and data structures like a hash table.
        ''' </summary>
        ''' <returns>A hash code for the current System.Object.</returns>
        Public Overrides Function GetHashCode() As Integer
            Return Me.Name.ToUpperInvariant.GetHashCode
        End Function

        ''' <summary>
        '''     Determines whether two <see cref="CtlState"></see>-objects have the same value.
        ''' </summary>
        ''' <param name="objA">First <see cref="CtlState"></see> object to compare (Left Operand).</param>
        ''' <param name="objB">Second <see cref="CtlState"></see> object to compare.</param>
        ''' <returns>
        ''' True - Die <see cref="Name"/>-Eigenschaften beider <see cref="CtlState"/>-Objekte sind in der
        ''' aktuellen Kultur gleich (Groß-/Kleinschreibung muss also
        ''' nicht beachtet werden).
        ''' </returns>
        Public Shared Operator =(objA As CtlState, objB As CtlState) As Boolean
            ' vgl. Microsoft-Beispiel für Equals(objA, objB) in "Object.Equals Method (Object, Object)"
            If Object.Equals(objA, Nothing) Then
                Return Object.Equals(objB, Nothing)
            End If
            Return objA.Equals(objB)
        End Operator

        Public Shared Operator <>(objA As CtlState, objB As CtlState) As Boolean
            ' vgl. Microsoft-Beispiel für Equals(objA, objB) in "Object.Equals Method (Object, Object)"
            If Object.Equals(objA, Nothing) Then
                Return Not Object.Equals(objB, Nothing)
            End If
            Return Not (objA.Equals(objB))
        End Operator

        ''' <summary>
        '''     Compares the current object with another object of the same type.
        ''' </summary>
        ''' <param name="other">An object to compare with this object.</param>
        ''' <returns>
        '''     Eine '32-bit-Vorzeichen'-Ganzzahl, die anzeigt, ob this object größer oder kleiner als
        '''     der other-Parameter ist:
        ''' 
        '''     Wert liegt im Bereich: Hochgestelltes Zeichen / Bedeutung
        ''' 
        '''     Kleiner als 0 (null) : <![CDATA[<]]> 0 : Diese Instanz ist kleiner als
        '''                            <paramref name="other" />.
        ''' 
        '''     Null : = 0 : Diese Instanz ist gleich <paramref name="other" />.
        ''' 
        '''     Größer als 0 (null) : > 0 : Diese Instanz ist größer als <paramref name="other" />.
        ''' </returns>
        ''' <remarks>
        '''     Für Infos zur Funktionsweise der Methode vgl.:
        '''    <a href="http://support.microsoft.com/default.aspx?scid=kb;LN;320727">
        '''         HOWTO: Use IComparable to Sort Command Line Arguments</a>
        ''' </remarks>
        Public Function CompareTo(other As CtlState) As Integer Implements IComparable(Of CtlState).CompareTo
            If other Is Nothing Then
                Return 1
            End If
            ' Ordinal and case-insensitive, consistent with Equals. Any instance sorts after
            ' Nothing.
            Return String.Compare(Me.Name, other.Name, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        '''     Hilfs-Funktion zur Unterstützung von überladenen Operatoren.
        ''' </summary>
        ''' <param name="objA">Left Operand.</param>
        ''' <param name="objB">Right Operand.</param>
        ''' <returns>
        '''     Eine '32-bit-Vorzeichen'-Ganzzahl, die anzeigt, ob objA größer oder kleiner als
        '''     objB ist:
        ''' 
        '''     Wert liegt im Bereich: Hochgestelltes Zeichen / Bedeutung
        ''' 
        '''     Kleiner als 0 (null) : <![CDATA[<]]> 0 : objA ist kleiner als objB.
        ''' 
        '''     Null : = 0 : objA ist gleich objB.
        ''' 
        '''     Größer als 0 (null) : > 0 : objA ist größer als objB.
        ''' </returns>
        ''' <remarks>
        '''     Unterstützt auch Aufrufe wie CompareTo(Nothing, Value); dann gilt:
        '''     :Value > Nothing
        '''     :Nothing = Nothing (Die Object.ReferenceEquals-Bedingung sollte innerhalb der
        '''      aufrufenden Funktion einsatzfähig werden.)
        '''     Details / Quellencode: siehe CSLA(.Net), Datei \ExtensionMethods.vb
        ''' </remarks>
        Public Overloads Shared Function Compare(objA As CtlState, objB As CtlState) As Integer
            ' Nothing sorts before any value, and two Nothing values compare as 0.
            If (objA Is Nothing) Then
                Return If(objB Is Nothing, 0, -1)
            End If
            Return If(objB Is Nothing, 1, objA.CompareTo(objB))
        End Function

        Public Shared Operator <(objA As CtlState, objB As CtlState) As Boolean
            If (objA Is Nothing) Then
                Return objB IsNot Nothing
            Else
                Return If(objB Is Nothing, False, (objA.CompareTo(objB) < 0))
            End If
        End Operator

        Public Shared Operator >(objA As CtlState, objB As CtlState) As Boolean
            If (objA Is Nothing) Then
                Return False
            Else
                Return If(objB Is Nothing, True, (objA.CompareTo(objB) > 0))
            End If
        End Operator

#End Region

    End Class

    ''' <summary>
    ''' Root of one per-form XML file. Location and Size are the normal (restored) bounds, and
    ''' Controls holds the grid and splitter entries.
    ''' </summary>
    <Serializable()> _
    Public Class FormState

        ''' <summary>
        '''     Initializes a new, empty <see cref="FormState" />.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        '''     Initializes a new <see cref="FormState" /> with the given values.
        ''' </summary>
        ''' <param name="name">Specifies the <see cref="Name" /> value.</param>
        ''' <param name="windowState">Specifies the <see cref="WindowState" /> value.</param>
        ''' <param name="location">Specifies the <see cref="Location" /> value.</param>
        ''' <param name="size">Specifies the <see cref="Size" /> value.</param>
        ''' <remarks></remarks>
        Friend Sub New(name As String, windowState As FormWindowState, location As Point, size As Size)
            _name = name
            _windowState = windowState
            _location = location
            _size = size
        End Sub

        Private _name As String
        <XmlAttribute()> _
        Public Property Name() As String
            Get
                Return Me._name
            End Get
            Set(value As String)
                If Name <> value Then Me._name = value
            End Set
        End Property

        Private _windowState As FormWindowState
        <XmlAttribute()> _
        Public Property WindowState() As FormWindowState
            Get
                Return Me._windowState
            End Get
            Set(value As FormWindowState)
                If WindowState <> value Then Me._windowState = value
            End Set
        End Property

        Private _location As Point
        <XmlElement()> _
        Public Property Location() As Point
            Get
                Return Me._location
            End Get
            Set(value As Point)
                If Location <> value Then Me._location = value
            End Set
        End Property

        Private _size As Size
        <XmlElement()> _
        Public Property Size() As Size
            Get
                Return Me._size
            End Get
            Set(value As Size)
                If Me.Size <> value Then Me._size = value
            End Set
        End Property

        Private _ctls As CtlStates
        <XmlElement(GetType(CtlStates))> _
        Public ReadOnly Property Controls() As CtlStates
            Get
                If _ctls Is Nothing Then _ctls = New CtlStates
                Return Me._ctls
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Component that hooks a form's Load and FormClosing to restore and save its state in a
    ''' per-user XML file named after the form.
    ''' </summary>
    Public Class FormStateSaver
        Inherits Component

        Private form As Form

        ''' <summary>
        ''' Gets or sets the form to use state saving on.
        ''' </summary>
        <XmlIgnore()> _
        Public Property FormToSave() As Form
            Get
                Return Me.form
            End Get
            Set(value As Form)
                ' Unhooks the previous form before switching, so handlers are neither left on the
                ' old form nor doubled on the new one.
                RemoveEventsFromForm()
                Me.form = value
                AddEventsToForm()
            End Set
        End Property

        Private m_saveSize As Boolean = True
        <XmlIgnore()> _
        <DefaultValue(True)> _
        Public Property SaveSize() As Boolean
            Get
                Return Me.m_saveSize
            End Get
            Set(value As Boolean)
                Me.m_saveSize = value
            End Set
        End Property

        Private m_saveLocation As Boolean = True
        <XmlIgnore()> _
        <DefaultValue(True)> _
        Public Property SaveLocation() As Boolean
            Get
                Return Me.m_saveLocation
            End Get
            Set(value As Boolean)
                Me.m_saveLocation = value
            End Set
        End Property

        Private m_saveWindowState As Boolean = True
        <XmlIgnore()> _
        <DefaultValue(True)> _
        Public Property SaveWindowState() As Boolean
            Get
                Return Me.m_saveWindowState
            End Get
            Set(value As Boolean)
                Me.m_saveWindowState = value
            End Set
        End Property

        Private m_saveControlState As Boolean = True
        <XmlIgnore()> _
        <DefaultValue(True)> _
        Public Property SaveControlState() As Boolean
            Get
                Return Me.m_saveControlState
            End Get
            Set(value As Boolean)
                Me.m_saveControlState = value
            End Set
        End Property

        Private closingHandler As System.Windows.Forms.FormClosingEventHandler

        Private Sub AddEventsToForm()
            ' No hooks in design mode, so the designer never reads or writes state files.
            If Not DesignMode AndAlso form IsNot Nothing Then
                AddHandler form.Load, New EventHandler(AddressOf Form_Load)
                If closingHandler Is Nothing Then closingHandler = New System.Windows.Forms.FormClosingEventHandler(AddressOf Form_FormClosing)
                AddHandler form.FormClosing, closingHandler
            End If
        End Sub

        Private Sub RemoveEventsFromForm()
            If Not DesignMode AndAlso form IsNot Nothing Then
                RemoveHandler form.Load, New EventHandler(AddressOf Form_Load)
                RemoveHandler form.FormClosing, closingHandler
            End If
        End Sub

        ''' <summary>
        '''     Registriert Form-Ereignisse oder localte Einstellungen von untergeordneten Controls.
        ''' </summary>
        ''' <param name="ctrls"></param>
        ''' <param name="parentCtlName"></param>
        ''' <remarks></remarks>
        Private Sub AddEventsToControls(ctrls As Control.ControlCollection, parentCtlName As String)

            Dim ctlName As String

            ' Builds the dotted key from control names, e.g. "split1.grid1". An unnamed control
            ' reuses its parent's key. LoadCtls and SaveCtls build keys the same way, otherwise
            ' stored entries would not be found.
            For Each ctl As Control In ctrls
                ' vom Client vergebener Name gehört zu den Control-Eigenschaften, die sich zur Laufzeit 
                ' nicht (unbeabsichtigt) ändern; wird also als Key verwendet
                If parentCtlName Is Nothing OrElse String.IsNullOrEmpty(parentCtlName) Then
                    ctlName = ctl.Name

                ElseIf ctl.Name Is Nothing OrElse String.IsNullOrEmpty(ctl.Name) Then
                    ctlName = parentCtlName

                Else
                    ctlName = parentCtlName & "." & ctl.Name
                End If

                ' An exact type check, so classes derived from SplitContainer are not handled.
                If ctl.GetType Is GetType(SplitContainer) Then
                    ' Tag holds the key until the first paint. While Tag is set,
                    ' SaveSplitContainerSettings does not overwrite the stored distance. Any Tag
                    ' the application set is replaced.
                    ctl.Tag = ctlName
                    AddHandler ctl.Paint, New PaintEventHandler(AddressOf SplitContainer_Paint)
                End If

                AddEventsToControls(ctl.Controls, ctlName)
            Next
        End Sub

        Private Sub Form_Load(sender As Object, e As EventArgs)
            ' Registers splitters before loading. Their Paint runs later, after _formState has
            ' been read.
            AddEventsToControls(form.Controls, "")
            LoadFormState()
        End Sub

        Private Sub Form_FormClosing(sender As Object, e As EventArgs)
            SaveFormState()
        End Sub

        ''' <summary>
        ''' Stellt sicher, dass der Spalter die förmatierte Größe hat.
        ''' Dadurch funktioniert z.B. die Panel1MinSize-Eigenschaft auch in der Funktion LoadSplitContainerSettings.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub SplitContainer_Paint(sender As Object, e As PaintEventArgs)
            ' Applies the stored distance at the first paint, when the container has its final
            ' size. The percentage and minimum panel sizes are then computed against the real
            ' size.
            Dim spl As SplitContainer = TryCast(sender, SplitContainer)

            If Not (spl Is Nothing) Then
                LoadSplitContainerSettings(spl)
                ' Clearing Tag and removing the handler applies the setting once and allows it to
                ' be saved on closing.
                spl.Tag = Nothing
                RemoveHandler spl.Paint, AddressOf SplitContainer_Paint
            End If
        End Sub

        ''' <summary>
        '''     Ändert die Position eines Fensterteilers (d.h. Trennleiste) relativ zur aktuellen Breite.
        ''' </summary>
        ''' <param name="spl">Das Segment-Steuerelement.</param>
        ''' <param name="value">Neue relative Breite in Prozent.</param>
        ''' <remarks></remarks>
        Private Shared Sub SetSplitterDistance(spl As SplitContainer, value As Double)
            Dim getSize As Func(Of SplitContainer, Integer) = _
                Function(c As SplitContainer)
                    If c.Orientation = Orientation.Vertical Then
                        Return c.Size.Width
                    End If

                    Return c.Size.Height
                End Function

            ' The stored value's unit depends on FixedPanel: pixels for Panel1, pixels of Panel2
            ' measured from the far edge for Panel2, otherwise percent. Example: a width of 400
            ' with 25 gives 100 when nothing is fixed, and 150 gives 250 with Panel2 fixed.
            ' Changing FixedPanel reinterprets values already stored.
            spl.SplitterDistance = If(spl.FixedPanel = FixedPanel.Panel1, CInt(value), _
                          If(spl.FixedPanel = FixedPanel.Panel2, getSize(spl) - CInt(value), CInt(Math.Round(value * getSize(spl) / 100, 0))))
        End Sub

        ''' <summary>
        '''     Liefert die relative Breite eines Fensterteilers in Prozent.
        ''' </summary>
        ''' <param name="spl">Das Segment-Steuerelement.</param>
        ''' <remarks></remarks>
        Private Shared Function GetSplitterDistance(spl As SplitContainer) As Double
            Dim getSize As Func(Of SplitContainer, Integer) = _
               Function(c As SplitContainer)
                   If c.Orientation = Orientation.Vertical Then
                       Return c.Size.Width
                   End If

                   Return c.Size.Height
               End Function

            If spl.FixedPanel = FixedPanel.Panel1 Then
                Return spl.SplitterDistance
            End If
            If spl.FixedPanel = FixedPanel.Panel2 Then
                Return getSize(spl) - spl.SplitterDistance
            End If
            ' Percent of the width for vertical orientation, otherwise of the height. Example: a
            ' distance of 100 in a width of 400 gives 25.
            Return (spl.SplitterDistance / getSize(spl)) * 100
        End Function

        ''' <summary>
        '''     Liefert Pfad zur Speicherung der Fenster-Positionen.
        ''' </summary>
        ''' <value>
        '''     Beispiel:
        ''' 
        '''     C:\Dokumente und Einstellungen\<i>{AppUser}</i>\Anwendungsdaten\WindowPositions\
        ''' </value>
        ''' <returns>Pfad zum Ordner "WindowPositions".</returns>
        ''' <remarks>
        '''     Unter Windows XP:
        '''     * "%APPDATA%" verweist normalerweise auf "C:\Dokumente und Einstellungen\<i>{AppUser}</i>\<b>Anwendungsdaten</b>".
        ''' 
        '''     Unter Vista:
        '''     * "%APPDATA%" verweist normalerweise auf "%USERPROFILE%\AppData\<b>Roaming</b>\".
        ''' </remarks>
        Protected Function GetXmlPath() As String

            Dim path As String = ""
            Try

                path = HelpFunc.LocalUserAppDataPath


                ' Ordner "WindowPositions" in "AppData" sicherstellen

                path = System.IO.Path.Combine(path, "WindowPositions")

                ' Creates the "WindowPositions" folder on first use. The file is named after
                ' form.Name, so forms with the same name share one file.
                If Not System.IO.Directory.Exists(path) Then
                    System.IO.Directory.CreateDirectory(path)
                End If

            Catch ex As Exception
                ' Errors resolving or creating the folder propagate to the caller.
                Throw
            End Try

            If String.IsNullOrWhiteSpace(path) Then
                Return ""
            Else
                ' Pfad + XML-FileName für Parameter form zurückgeben
                Return System.IO.Path.Combine(path, form.Name & ".xml")
            End If
        End Function

        Private _formState As FormState

        Private Sub LoadFormState()
            If form Is Nothing Then
                Return
            End If

            ' With all three flags off nothing is loaded, not even control state. SaveControlState
            ' alone has no effect.
            If Not m_saveLocation AndAlso Not m_saveSize AndAlso Not m_saveWindowState Then
                Return
            End If

            Dim FileName As String = GetXmlPath()
            ' On first run there is no file. The form keeps its designer values, _formState stays
            ' Nothing, splitter paints change nothing, and the next save creates a fresh state.
            If Not System.IO.File.Exists(FileName) Then
                Return
            End If

            ' A file that cannot be deserialized raises its error out of the form's Load.
            Using xmlTr As New System.Xml.XmlTextReader(FileName)
                Dim xmlSr As New System.Xml.Serialization.XmlSerializer(GetType(FormState))
                _formState = CType(xmlSr.Deserialize(xmlTr), FormState)

            End Using

            With form
                ' SuspendLayout batches the state, location and size changes into one layout pass.
                .SuspendLayout()
                If m_saveWindowState AndAlso _formState.WindowState <> FormWindowState.Minimized Then
                    .WindowState = _formState.WindowState
                End If
                If m_saveLocation Then
                    .Location = _formState.Location
                End If
                If m_saveSize Then
                    .Size = _formState.Size
                End If
                .ResumeLayout()
                ' Grid column widths are applied here. Splitter distances wait for each
                ' container's first paint.
                If m_saveControlState Then
                    ' Spaltenbreiten, Dock-Einstellungen der Segment-Steuerelemente laden; normalerweise nicht 
                    ' erforderlich, wenn die Anwendung, die NetWinSaver-Funktion verwendet, regelmäßig geöffnet und 
                    ' geschlossen wird, weil dann ja die Formults fast immer OK sind.
                    LoadCtls(.Controls, "")
                End If
            End With
        End Sub

        Private Sub LoadCtls(ctls As Control.ControlCollection, parentCtlName As String)
            Dim ctlName As String
            For Each ctl As Control In ctls
                ' vom Client vergebener Name gehört zu den Control-Eigenschaften, die sich zur Laufzeit 
                ' nicht (unbeabsichtigt) ändern; wird also als Key verwendet
                If parentCtlName Is Nothing OrElse String.IsNullOrEmpty(parentCtlName) Then
                    ctlName = ctl.Name

                ElseIf ctl.Name Is Nothing OrElse String.IsNullOrEmpty(ctl.Name) Then
                    ctlName = parentCtlName

                Else
                    ctlName = parentCtlName & "." & ctl.Name
                End If

                If ctl.GetType Is GetType(DataGridView) Then
                    For Each gridCol As DataGridViewColumn In CType(ctl, DataGridView).Columns
                        ' Only user-resizable columns without autosizing get a width, since
                        ' autosizing would replace it. SaveCtls uses the same filter.
                        If (gridCol.Resizable <> DataGridViewTriState.False) AndAlso _
                           ((gridCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.None) Or _
                          (gridCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet)) Then
                            ' Breite eintragen
                            Dim ctlState As CtlState = FindCtlState(_formState.Controls, ctlName & "." & gridCol.Name)
                            If Not (ctlState Is Nothing) Then
                                ' The stored Double is rounded to whole pixels.
                                gridCol.Width = CInt(ctlState.Width)
                            End If
                        End If
                    Next
                End If

                LoadCtls(ctl.Controls, ctlName)
            Next
        End Sub

        ''' <summary>
        '''     Ändert die Position eines Fensterteilers (d.h. Trennleiste) relativ zur aktuellen Breite.
        ''' </summary>
        ''' <param name="spl">Das Segment-Steuerelement.</param>
        ''' <remarks></remarks>
        Private Sub LoadSplitContainerSettings(spl As SplitContainer)
            If spl Is Nothing Then
                Throw New ArgumentNullException("spl")
            End If

            ' Nothing happens if Tag is unset or no state file was loaded.
            If (Not spl.Tag Is Nothing) AndAlso (Not _formState Is Nothing) Then
                Dim name As String = CStr(spl.Tag)
                Dim ctlState As CtlState = FindCtlState(_formState.Controls, name)

                If Not (ctlState Is Nothing) Then
                    ' The distance sits in a child entry named "<key>.SplitterDistance", whose
                    ' Width holds the value.
                    Dim ctlSplitterDistanceName As String = name & ".SplitterDistance"
                    If Not (ctlState.Controls(ctlSplitterDistanceName) Is Nothing) Then
                        SetSplitterDistance(spl, ctlState.Controls(ctlSplitterDistanceName).Width)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' In <paramref name="ctls"/> rekursiv alle Steuerelement-Einstellungen finden,
        ''' deren <see cref="CtlState.Name"/>-Eigenschaft <paramref name="name"/> entspricht.
        ''' </summary>
        ''' <param name="ctls"></param>
        ''' <param name="name"></param>
        ''' <returns></returns>
        Private Function FindCtlState(ctls As CtlStates, name As String) As CtlState
            ' Depth-first and case-insensitive, so the first match wins. Returns Nothing when no
            ' entry matches.
            Dim kx As CtlState = Nothing
            For Each k As CtlState In ctls
                If k.Name.ToUpperInvariant = name.ToUpperInvariant Then
                    Return k
                Else
                    kx = FindCtlState(k.Controls, name)
                    If Not (kx Is Nothing) Then
                        Return kx
                    End If
                End If
            Next

            Return kx
        End Function

        Private Sub SaveFormState()
            If form Is Nothing Then
                Return
            End If

            If Not m_saveLocation AndAlso Not m_saveSize AndAlso Not m_saveWindowState Then
                Return
            End If

            Try
                ' For maximized or minimized forms the normal bounds are saved, so restoring gives
                ' a sensible size. WindowState itself is saved as it is.
                Dim rectT As Rectangle = form.Bounds
                If Not (form.WindowState = FormWindowState.Normal) Then
                    ' Normal-Position, Größe bestimmen für FormWindowState != "Normal".
                    rectT = form.RestoreBounds
                End If

                ' Bounds and state are always written whatever the Save flags say; the flags only
                ' limit loading.
                If (_formState Is Nothing) Then
                    _formState = New FormState(form.Name, form.WindowState, rectT.Location, rectT.Size)
                Else
                    ' Updates the loaded state in place, so entries for controls no longer on the
                    ' form stay in the file.
                    With _formState
                        .WindowState = form.WindowState
                        .Location = rectT.Location
                        .Size = rectT.Size
                    End With
                End If

                If m_saveControlState Then
                    ' Spaltenbreiten, Dock-Einstellungen der Segment-Steuerelemente speichern; normalerweise nicht 
                    ' erforderlich, wenn die Anwendung, die NetWinSaver-Funktion verwendet, regelmäßig geöffnet und 
                    ' geschlossen wird, weil dann ja die Formults fast immer OK sind.
                    SaveCtls(form.Controls, "")
                End If

                Dim xmlSr As New System.Xml.Serialization.XmlSerializer(GetType(FormState))
                ' Replaces any existing file for this form.
                Using xmlTr As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(GetXmlPath(), GetXmlWriterSettings())
                    xmlSr.Serialize(xmlTr, _formState)
                End Using
            Catch
                Throw
            End Try
        End Sub

        Private Sub SaveCtls(ctls As Control.ControlCollection, parentCtlName As String)
            Dim ctlName As String
            Try
                For Each ctl As Control In ctls

                    ' vom Client vergebener Name gehört zu den Control-Eigenschaften, die sich zur Laufzeit 
                    ' nicht (unbeabsichtigt) ändern; wird also als Key verwendet
                    If parentCtlName Is Nothing OrElse String.IsNullOrEmpty(parentCtlName) Then
                        ctlName = ctl.Name

                    ElseIf ctl.Name Is Nothing OrElse String.IsNullOrEmpty(ctl.Name) Then
                        ctlName = parentCtlName

                    Else
                        ctlName = parentCtlName & "." & ctl.Name
                    End If

                    If ctl.GetType Is GetType(DataGridView) Then
                        ' The grid's own entry carries width 0, and its columns are stored as
                        ' child entries.
                        Dim prop As CtlState = Me.AddCtl(ctlName, 0)

                        For Each gridCol As DataGridViewColumn In CType(ctl, DataGridView).Columns

                            If (gridCol.Resizable <> DataGridViewTriState.False) AndAlso _
                                ((gridCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.None) Or _
                                 (gridCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet)) Then
                                ' Breite eintragen

                                Dim name As String = ctlName & "." & gridCol.Name

                                ' Updates an existing column entry or adds one, so repeated saves
                                ' do not duplicate names.
                                If prop.Controls.Find(name) Is Nothing Then
                                    prop.Controls.Add(name, gridCol.Width)

                                Else
                                    prop.Controls.Item(name).Width = gridCol.Width

                                End If
                            End If
                        Next
                    End If

                    ' Aktuelle SplitterDistance speichern.
                    If ctl.GetType Is GetType(SplitContainer) Then
                        SaveSplitContainerSettings(CType(ctl, SplitContainer), ctlName)
                    End If

                    ' Recurses into children, so grids and splitters inside panels are saved.
                    SaveCtls(ctl.Controls, ctlName)
                Next
            Catch
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Aktuelle SplitterDistance speichern.
        ''' </summary>
        ''' <param name="spl"></param>
        ''' <param name="name"></param>
        ''' <remarks></remarks>
        Private Sub SaveSplitContainerSettings(spl As SplitContainer, name As String)
            If spl Is Nothing Then
                Throw New ArgumentNullException("spl")
            End If

            ' A container still carrying its Tag was never painted, so its stored distance is kept
            ' instead of being overwritten with an unsized value.
            If (spl.Tag Is Nothing) Then
                ' Resets the container entry's width to 0. The distance goes into its
                ' "<key>.SplitterDistance" child, the entry LoadSplitContainerSettings reads.
                Dim state As CtlState = AddCtl(name, 0)

                Dim ctlSplitterDistanceName As String = name & ".SplitterDistance"
                If state.Controls.Item(ctlSplitterDistanceName) Is Nothing Then
                    state.Controls.Add(ctlSplitterDistanceName, GetSplitterDistance(spl))

                Else
                    state.Controls.Item(ctlSplitterDistanceName).Width = GetSplitterDistance(spl)

                End If
            End If
        End Sub

        ''' <summary>
        ''' Width is always overwritten. An existing entry is returned with its children kept.
        ''' </summary>
        Private Function AddCtl(name As String, width As Double) As CtlState
            If _formState.Controls.Find(name) Is Nothing Then
                Return _formState.Controls.Add(name, width)

            Else
                _formState.Controls.Item(name).Width = width
                Return _formState.Controls.Item(name)

            End If
        End Function

        ''' <summary>
        ''' Two-tab indentation, UTF-8 with an XML declaration. NewLineHandling.None writes newlines
        ''' in values unchanged.
        ''' </summary>
        Private Shared Function GetXmlWriterSettings() As System.Xml.XmlWriterSettings
            Dim _settings As New System.Xml.XmlWriterSettings

            _settings.Indent = True
            _settings.IndentChars = vbTab & vbTab
            _settings.OmitXmlDeclaration = False
            _settings.NewLineHandling = System.Xml.NewLineHandling.None
            _settings.Encoding = System.Text.Encoding.UTF8

            Return _settings
        End Function
    End Class
End Namespace
