Imports System.Text
Imports Ixtelix.Core

''' <summary>
''' Represents a <b>Ces-File</b> created by <i>Ixtelix</i>.
''' </summary>
Public NotInheritable Class CesFile
    ''' <summary>
    ''' Padding appended after every field value when a record is written. Its first two characters
    ''' are the end-of-value marker that FindFiller searches for on reading. WriteProfile takes
    ''' slices of up to 265 characters from it, so it must stay at least that long.
    ''' </summary>
    Private Const Filler As String = "##zuiwrethaklwqmztrsahghlsdopewrjlcxbkjljbnmbzrefcgasfdaxyweqrckvhlhlgcccvrsahghlrefaklwqmztrsahghlsdopewrjlcxbkjljbnmbzrefcgasfdaxyweqrckvhlhlgcccvrsahghlrefcgasfdaxyweqsdopewrjlcxbkjljbnmbnbdhgiuztcgasfdaxyweqsdopewrjlcxbkjljbnmaklwqmztrsahghlsdopewrjlcxbkjljbnmbzrefcgasfdaxyweqrckvhlhlgcccvrsahghlrefcgasfdaxyweqsdopewrjlcxbkjljbnmbnbdhgiuztbnbdhgiuzt"
    Private ReadOnly _path As String
    ''' <summary>
    ''' Filled from the "VE:" record in Open and replaced by the assembly file version in SaveData.
    ''' ReadProfile reads it, so the version record must come before any profile record.
    ''' </summary>
    Private _version As String
    Private _password As String
    Private _productPartner As ProductPartner = ProductPartner.Ixtelix
    ''' <summary>
    ''' Created on first access through Profiles, with this instance as the owner of the collection.
    ''' </summary>
    Private _profiles As CesProfiles


    ''' <summary>
    ''' Initializes a new instance of the <see cref="CesFile"/> class.
    ''' </summary>
    ''' <param name="filePath">The full file path of the <i>Ces-File</i>.</param>
    ''' <exception cref="ArgumentException">
    ''' Es wurde kein Pfad zur Ces Datei "atusces.txt" angegeben! 
    ''' or
    ''' Es wurde kein Dateipfad übergeben!
    ''' or
    ''' Die übergebene Datei "{filePath}" konnte nicht gefunden werden!
    ''' </exception>
    Public Sub New(filePath As String)
        ' A missing or blank path is rejected before any file system access. An existing file is
        ' parsed; otherwise a new file is written at once.
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("Es wurde kein Pfad zur Ces Datei ""atusces.txt"" angegeben!", NameOf(filePath))
        End If

        _path = filePath

        ' The target folder is created first, so that CreateNewCesFile can write the file even
        ' when the folder does not exist yet.
        Dim p As String = IO.Path.GetDirectoryName(_path)
        If Not IO.Directory.Exists(p) Then
            IO.Directory.CreateDirectory(p)
        End If

        ' A new file is written through CreateNewCesFile. That call fills in a default password
        ' when none is set and stamps the current assembly version.
        If IO.File.Exists(_path) Then
            Open(_path)
        Else
            CreateNewCesFile(_path)
        End If
    End Sub


    ''' <summary>
    ''' Gets the full file path of the <i>Ces-File</i>.
    ''' </summary>
    Public ReadOnly Property Path As String
        Get
            Return _path
        End Get
    End Property

    ''' <summary>
    ''' Gets the version of the <i>Ces-File</i>.
    ''' </summary>
    Public ReadOnly Property Version As String
        Get
            Return _version
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the password of the <i>Ces-File</i>.
    ''' </summary>
    Public Property Password As String
        Get
            Return _password
        End Get
        Set(value As String)
            If _password <> value Then
                _password = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the product partner of the <i>Ces-File</i>.
    ''' </summary>
    Public Property ProductPartner As ProductPartner
        Get
            Return _productPartner
        End Get
        Set(value As ProductPartner)
            _productPartner = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the collection of <see cref="CesProfile" />s.
    ''' </summary>
    Public ReadOnly Property Profiles As CesProfiles
        Get
            ' Lazy creation means Open, SaveData and ProfilesByProduct all share one collection.
            If _profiles Is Nothing Then _profiles = New CesProfiles(Me)
            Return _profiles
        End Get
    End Property

    ''' <summary>
    ''' Gets a filtered collection of <see cref="CesProfile" />s depending on the product
    ''' </summary>
    ''' <param name="product">The needed <see cref="Products"/></param>
    ''' <returns>Returns a <see cref="CesProfiles"></see> collection of <see cref="CesProfile"/>s of the given product</returns>
    Default Public ReadOnly Property ProfilesByProduct(ByVal product As Products) As CesProfiles
        Get
            Dim result As CesProfiles
            ' Products.None yields Nothing rather than an empty collection. Any other value builds
            ' a new CesProfiles on each call, holding the profiles whose ProductId matches.
            If product <> Products.None Then
                result = New CesProfiles(Me, Profiles.Where(Function(p) p.ProductId = product).ToList)
            Else
                result = Nothing
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Returns a default <see cref="CesProfile"/> if it can resolve a default CesProfile
    ''' </summary>
    ''' <param name="product">The needed <see cref="Products"/></param>
    ''' <returns>Returns a default CesProfil; if no default profile can be found or there are no profiles it returns Nothing</returns>
    Public ReadOnly Property DefaultProfile(product As Products) As CesProfile
        Get
            ' Returns Nothing for Products.None, when no profile matches the product, or when no
            ' matching profile has IsDefault set. If several are flagged as default, the first in
            ' collection order wins.
            If ProfilesByProduct(product) Is Nothing OrElse ProfilesByProduct(product).Count <= 0 Then Return Nothing
            Return ProfilesByProduct(product).FirstOrDefault(Function(cp) cp.IsDefault)
        End Get
    End Property

    ''' <summary>
    ''' Ermittelt den Pfad der aktuellen ces(p)-Datei aus dem Windows Registry
    ''' </summary>
    ''' <returns>Gibt einen String Pfad zurück</returns>
    Public Shared Function GetCesPathFromRegistry() As String
        ' A 64-bit process opens the Wow6432Node key directly. Windows redirects a 32-bit process
        ' to that same key, so both read the same 32-bit registry view. Returns an empty string
        ' when the key or the "Cespfad" value is missing.
        If Environment.Is64BitProcess Then
            Using mKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\IXTELIX\CES")
                If mKey IsNot Nothing Then Return mKey.GetValue("Cespfad", "").ToString
            End Using
        Else
            Using mKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\IXTELIX\CES")
                If mKey IsNot Nothing Then Return mKey.GetValue("Cespfad", "").ToString
            End Using
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Ermittelt je nach ProductID aus dem Windows Registry die zuletzt verwendete ces(p)-Projekt Bezeichnung
    ''' <code>
    ''' Dev. Product            Cespfad Registry Pfad
    ''' Anlage Buchhalter       "Software\IXTELIX\Anlage\Projekt"
    ''' Obolus                  "Software\IXTELIX\Obolus\Projekt"
    ''' </code>
    ''' </summary>
    ''' <param name="product">The needed <see cref="Products"/></param>
    ''' <returns>Gibt die letzt verwendete ces(p)-Projekt Bezeichnung zurück</returns>
    Public Shared Function LastUsedProfile(product As Products) As String
        Dim registrySubKey As String = ""
        ' Only Kore and Anbu have a per-user registry key. Every other product returns an empty
        ' string at once, and so does a missing key or a blank "Defaultprofil" value.
        Select Case product
            Case Ixtelix.Ces.Api.Products.Kore
                registrySubKey = "Software\IXTELIX\Obolus\Projekt"
            Case Ixtelix.Ces.Api.Products.Anbu
                registrySubKey = "Software\IXTELIX\Anlage\Projekt"
            Case Else
                Return ""
        End Select
        If String.IsNullOrWhiteSpace(registrySubKey) = False Then
            Using mKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(registrySubKey)
                If mKey IsNot Nothing Then
                    Dim tResult As String = mKey.GetValue("Defaultprofil", "").ToString
                    If String.IsNullOrWhiteSpace(tResult) = False Then
                        Return tResult
                    End If
                End If
            End Using
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Schaut in der Registry ob 
    ''' <code>
    ''' SOFTWARE\Wow6432Node\IXTELIX\Driver Settings\SQL Server
    ''' Value UseOLEDB = 1 ist, wenn ein Ixtelix Produkt gestartet wird
    ''' </code>
    ''' </summary>
    ''' <returns>Gibt bei UseOLEDB = 1 einen True zurück. Bei <c>False</c> hat der Key keinen Wert oder es gibt den Key in der Registry nicht.</returns>
    Private Shared Function IsUseOleDB() As Boolean
        Dim mKEYREAD As Integer = 0
        If Environment.Is64BitProcess Then
            Using mKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\IXTELIX\Driver Settings\SQL Server")
                If mKey IsNot Nothing Then
                    ' If the UseOLEDB value is absent, GetValue returns Nothing and CInt(Nothing)
                    ' is 0, so the result falls to False.
                    mKEYREAD = CInt(mKey.GetValue("UseOLEDB"))
                End If
            End Using
        Else
            Using mKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\IXTELIX\Driver Settings\SQL Server")
                If mKey IsNot Nothing Then
                    mKEYREAD = CInt(mKey.GetValue("UseOLEDB"))
                End If
            End Using
        End If

        ' Only a stored value of exactly 1 enables the OleDb override. A value of 0, 2 or a
        ' missing value yields False.
        If mKEYREAD = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Gets the name of the OleDB Provider which the <i>Ixtelix</i> products using when connecting to SQL-Server databases.
    ''' </summary>
    Friend Shared Function GetOleDBProvider() As String
        Dim result As String = ""
        ' Reads the same registry key as IsUseOleDB. Returns an empty string if either the key or
        ' the OLEDBProvider value is absent.
        If Environment.Is64BitProcess Then
            Using mKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\IXTELIX\Driver Settings\SQL Server")
                If mKey IsNot Nothing Then result = mKey.GetValue("OLEDBProvider", "").ToString
            End Using
        Else
            Using mKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\IXTELIX\Driver Settings\SQL Server")
                If mKey IsNot Nothing Then result = mKey.GetValue("OLEDBProvider", "").ToString
            End Using
        End If
        Return result
    End Function

    ''' <summary>
    ''' liest die Projektnamen und Projektbeschreibungen aus dem Textfile
    ''' </summary>
    Private Sub Open(filePath As String)
        If filePath Is Nothing OrElse String.IsNullOrEmpty(filePath) Then Throw New ArgumentException("Es wurde kein Dateipfad übergeben!", NameOf(filePath))
        If Not IO.File.Exists(filePath) Then Throw New ArgumentException($"Die übergebene Datei ""{filePath}"" konnte nicht gefunden werden!", NameOf(filePath))

        ' Change events are switched off while the profiles are filled from the file.
        ' AcceptChanges runs before they are switched back on.
        EditableObject.RaiseChangedEvents = False

        Dim res As String
        Dim tName As String = ""
        Dim tOwner As String = ""
        Dim tComputer As String = ""
        Dim tPath As String = ""

        Using sRead As New IO.StreamReader(filePath, Encoding.ASCII)
            While sRead.EndOfStream = False
                res = sRead.ReadLine()

                ' Each encoded line holds five blocks at fixed positions: 820 characters, then
                ' four blocks of 540. EncodeData produces this same layout.
                Dim n As String = GetStringSection(res, 0, 820)
                tName = GetStringSection(res, 820, 540)
                tOwner = GetStringSection(res, 1360, 540)
                tComputer = GetStringSection(res, 1900, 540)
                tPath = GetStringSection(res, 2440, 540)

                Dim tvName As String = Crypting.Decode(n)
                tName = Crypting.Decode(tName)
                tOwner = Crypting.Decode(tOwner)
                tComputer = Crypting.Decode(tComputer)
                tPath = Crypting.Decode(tPath)

                ' Padding the decoded blocks to 410 and 270 characters places them at the fixed
                ' positions 0, 410, 680, 950 and 1220. ReadProfile's offsets depend on these
                ' positions.
                res = tvName.PadRight(410)
                res &= tName.PadRight(270)
                res &= tOwner.PadRight(270)
                res &= tComputer.PadRight(270)
                res &= tPath.PadRight(270)

                ReadLine(res)
            End While
        End Using

        Profiles.AcceptChanges()

        EditableObject.RaiseChangedEvents = True
    End Sub

    Private Sub ReadLine(line As String)
        ' The first three characters identify the record type. Every line therefore needs at least
        ' three characters after decoding, or Substring throws.
        Dim kz As String = line.Substring(0, 3)

        Select Case kz
            Case "VE:"
                Dim f As Integer = FindFiller(line)
                If f > -1 Then
                    ' For example, with "VE: 1.2.3##…" FindFiller returns 9. The section from 3
                    ' with length 6 is " 1.2.3", which trims to "1.2.3". A line without the marker
                    ' leaves the value unchanged.
                    _version = GetStringSection(line, 3, f - 3)
                End If
                Exit Sub
            Case "AD:"
                Dim f As Integer = FindFiller(line)
                If f > -1 Then
                    _password = GetStringSection(line, 3, f - 3)
                End If
                Exit Sub
            Case Else
                ' Any other prefix is compared with the markup of every DatabaseType value. A line
                ' that matches none, such as the header and filler records, adds no profile.
                Dim x As Array = GetType(DatabaseType).GetEnumValues
                For i As Integer = 0 To x.Length - 1
                    If kz = GlobalListHelper.GetMarkup(x.GetValue(i)) Then
                        ReadProfile(line)
                    End If
                Next
        End Select
    End Sub

    Private Sub ReadProfile(line As String)
        ' The record starts with a seven-character prefix: three characters of markup, one
        ' connection digit, one default flag and two product digits. The named fields follow in
        ' tExtern.
        Dim profile As New CesProfile(Me)

        With profile
            .DBType = GlobalListHelper.GetDbType(line.Substring(0, 3))
            ' The dots are removed and the rest parsed as a number, so "1.2.3" becomes 123. This
            ' throws if no version record has been read before.
            .SetVersion = CInt(_version.Replace(".", ""))
            ' The stored digit becomes the ConnectionType. It can be replaced below when the
            ' registry asks for OleDb.
            .ConnectionType = CType(CInt(line.Substring(3, 1)), ConnectionType)   '(0ODBC, 1OLEDODBC)
            'Enforce to OleDb for SqlServer databases only
            If IsUseOleDB() = True Then
                ' IsUseOleDB reads the registry again for every profile record. When it returns
                ' True, the stored connection digit is discarded in favour of the type
                ' GlobalListHelper derives from the database type.
                .ConnectionType = GlobalListHelper.GetConnectionType(.DBType)
            End If
            ' "1" converts to True and "0" to False, matching the digits that WriteProfile writes.
            .IsDefault = CBool(line.Substring(4, 1))
            ' Exactly two characters are read here, for example "03" becomes 3. The prefix is
            ' seven characters long only when the written product id has two digits.
            .ProductId = CType(CInt(line.Substring(5, 2)), Products)
            ' tExtern starts at absolute position 7. The eight 50-character slots therefore run to
            ' position 407, the end of the first plain block.
            Dim tExtern As String = line.Substring(7)

            Dim j As Integer
            For j = 1 To 12
                Select Case j
                    Case 1
                        ' Each of the first seven fields starts at its 50-character slot and ends
                        ' at the first filler marker. A value containing the marker would be cut
                        ' there.
                        .Name = GetStringSection(tExtern, (j - 1) * 50)
                    Case 2
                        .DBName = GetStringSection(tExtern, (j - 1) * 50)
                    Case 3
                        .DBServerName = GetStringSection(tExtern, (j - 1) * 50)
                    Case 4
                        .DBPassword = GetStringSection(tExtern, (j - 1) * 50)
                    Case 5
                        .DBUser = GetStringSection(tExtern, (j - 1) * 50)
                    Case 6
                        .DBServerMachine = GetStringSection(tExtern, (j - 1) * 50)
                    Case 7
                        .AnyNetworkClientOptions = GetStringSection(tExtern, (j - 1) * 50)
                    Case 8
                        ' This slot holds single characters in a fixed order: can-create,
                        ' auto-commit, network-client, the status digit and trusted-connection.
                        Dim tOptions As String = GetStringSection(tExtern, (j - 1) * 50)

                        .CanCreateDB = CBool(tOptions.Substring(0, 1))
                        .AutoCommit = CBool(tOptions.Substring(1, 1))
                        .AnyIsNetworkClient = CBool(tOptions.Substring(2, 1))
                        .Status = CType(CInt(tOptions.Substring(3, 1)), StatusType)
                        .TrustedConnection = CBool(tOptions.Substring(4, 1))
                    Case 9
                        ' The offset 403 inside tExtern is absolute position 410, the start of the
                        ' second decoded block. Likewise, 673, 943 and 1213 map to 680, 950 and
                        ' 1220.
                        .DBPath = GetStringSection(tExtern, 403)
                    Case 10
                        .BabPath = GetStringSection(tExtern, 673)
                    Case 11
                        .ReportsPath = GetStringSection(tExtern, 943)
                    Case 12
                        ' The fifth block holds whatever WriteProfile stored past the first 50
                        ' characters of AnyNetworkClientOptions. When both parts exist, they are
                        ' joined with a single space.
                        Dim tmp As String = GetStringSection(tExtern, 1213)

                        'Sometimes the database server is at the beginning holding servername, instance and/or port, so it
                        'should be used if needed
                        If .AnyNetworkClientOptions Is Nothing Or String.IsNullOrEmpty(.AnyNetworkClientOptions) Then
                            .AnyNetworkClientOptions = tmp
                        Else
                            .AnyNetworkClientOptions &= " " & tmp.Trim
                        End If
                End Select
            Next
        End With
        ' Adding the profile goes through the lazily created Profiles collection.
        Profiles.Add(profile)
    End Sub

    ''' <summary>
    ''' The marker search is ordinal and ignores case. Nothing or an empty string returns -1, so
    ''' callers treat it as "no marker found".
    ''' </summary>
    Private Shared Function FindFiller(text As String) As Integer
        If text Is Nothing OrElse String.IsNullOrEmpty(text) Then
            Return -1
        End If
        Return text.IndexOf(Filler.Substring(0, 2), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Reads from startId to the end of the text, then cuts at the first filler marker. A section
    ''' without a marker yields an empty string rather than the raw text.
    ''' </summary>
    Private Shared Function GetStringSection(text As String, startId As Integer) As String
        Dim subString As String = GetStringSection(text, startId, text.Length)
        Dim index As Integer = FindFiller(subString)
        If index >= 0 Then
            Return subString.Substring(0, index)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The slice is clipped at the end of the text and trimmed. For example, text of length 100
    ''' with start 90 and length 50 returns the last 10 characters. A start at or past the end
    ''' returns an empty string.
    ''' </summary>
    Private Shared Function GetStringSection(text As String, startId As Integer, length As Integer) As String
        If text Is Nothing OrElse String.IsNullOrEmpty(text) Then
            Return ""
        End If

        Dim subText As String = ""
        If text.Length >= startId + length Then
            ' section if not crossing the end of text
            subText = text.Substring(startId, length)
        ElseIf text.Length > startId Then
            ' section is crossing the end of text
            subText = text.Substring(startId)
        End If
        Return subText.Trim
    End Function

    Friend Sub Save()
        Save(_path)
    End Sub

    ''' <summary>
    ''' An existing file is rewritten in place. A missing file goes through CreateNewCesFile, which
    ''' also fills in the default password when it is empty.
    ''' </summary>
    Friend Sub Save(filePath As String)
        If IO.File.Exists(filePath) = True Then
            SaveData(filePath)
        Else
            CreateNewCesFile(filePath)
        End If
    End Sub

    ''' <summary>
    ''' The file is fully rewritten on each save. Profiles are written after the version and
    ''' password records, so Open reads _version before it parses any profile.
    ''' </summary>
    Private Sub SaveData(filePath As String)
        If filePath Is Nothing OrElse String.IsNullOrEmpty(filePath) Then Throw New ArgumentException("Es wurde kein Dateipfad übergeben!", NameOf(filePath))

        Profiles.AcceptChanges()

        ' Opening with append set to False truncates the file. Each record is flushed as soon as
        ' it is written.
        Using sWrite As New IO.StreamWriter(filePath, False, Encoding.ASCII)
            Dim cmdTyp As String = ""
            Dim tmp As String = ""

            cmdTyp = ""
            ' Records are written in this order: header, version, header, password, a filler-only
            ' line, then one line per profile. Each passes through EncodeData into the five-block
            ' layout.
            cmdTyp = AddFiller("HQ: ")
            tmp = EncodeData(cmdTyp)
            sWrite.WriteLine(tmp)
            sWrite.Flush()

            ' Die Version kann durchaus schon geändert worden sein
            _version = GetLastVersion()

            cmdTyp = AddFiller("VE: " & Version)
            tmp = EncodeData(cmdTyp)
            sWrite.WriteLine(tmp)
            sWrite.Flush()

            cmdTyp = AddFiller("HQ: ")
            tmp = EncodeData(cmdTyp)
            sWrite.WriteLine(tmp)
            sWrite.Flush()

            cmdTyp = AddFiller("AD: " & Password)
            tmp = EncodeData(cmdTyp)
            sWrite.WriteLine(tmp)
            sWrite.Flush()

            ' This line consists only of filler. On reading, its prefix is compared with the
            ' database markups in ReadLine.
            cmdTyp = Filler
            tmp = EncodeData(cmdTyp)
            sWrite.WriteLine(tmp)
            sWrite.Flush()

            'sort Profiles
            Profiles.SetDefaultSort()
            ' Profiles are sorted before writing, so the file's record order follows
            ' SetDefaultSort and not the insertion order.
            For Each profil As CesProfile In Profiles
                ' A profile with an Unknown connection type is stored as SqlOdbc. AcceptChanges
                ' runs again after the profile is changed here.
                If profil.ConnectionType = ConnectionType.Unknown Then
                    profil.ConnectionType = ConnectionType.SqlOdbc
                    Profiles.AcceptChanges()
                End If

                cmdTyp = WriteProfile(profil)
                tmp = EncodeData(cmdTyp)
                sWrite.WriteLine(tmp)
                sWrite.Flush()
            Next

            sWrite.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Builds the plain record that ReadProfile parses. It has the seven-character prefix, eight
    ''' 50-character slots and four 265-character slots, 1467 characters in all.
    ''' </summary>
    Private Function WriteProfile(myProfil As CesProfile) As String
        Dim strPcsTmp As String = ""

        With myProfil
            ' The markup must be three characters long, because ReadLine and ReadProfile take the
            ' record type from the first three characters.
            strPcsTmp &= GlobalListHelper.GetMarkup(.DBType)
            strPcsTmp &= CInt(.ConnectionType).ToString
            ' In VB, CInt(True) is -1, so multiplying by -1 writes "1" for True and "0" for False.
            strPcsTmp &= CInt(.IsDefault) * -1
            ' ToString adds no leading zero, while ReadProfile always reads two digits at position
            ' 5.
            strPcsTmp &= CInt(.ProductId).ToString

            Dim i As Integer
            For i = 1 To 12
                Select Case i
                    Case 1
                        ' Name, DBName, DBServerName, DBPassword and DBUser must be non-null and
                        ' at most 50 characters long. A longer value makes the Substring length
                        ' negative, and Substring throws.
                        strPcsTmp &= .Name & Filler.Substring(0, 50 - .Name.Length)
                    Case 2
                        strPcsTmp &= .DBName & Filler.Substring(0, 50 - .DBName.Length)
                    Case 3
                        strPcsTmp &= .DBServerName & Filler.Substring(0, 50 - .DBServerName.Length)
                    Case 4
                        strPcsTmp &= .DBPassword & Filler.Substring(0, 50 - .DBPassword.Length)
                    Case 5
                        strPcsTmp &= .DBUser & Filler.Substring(0, 50 - .DBUser.Length)
                    Case 6
                        If .DBServerMachine Is Nothing Then
                            strPcsTmp &= Filler.Substring(0, 50)
                        Else
                            strPcsTmp &= .DBServerMachine & Filler.Substring(0, 50 - .DBServerMachine.Length)
                        End If
                    Case 7
                        If String.IsNullOrEmpty(.AnyNetworkClientOptions) = False Then
                            ' Values over 50 characters are split. The first 50 go into this slot
                            ' with no filler after them, and the rest is stored in the last
                            ' 265-character slot under case 12.
                            If .AnyNetworkClientOptions.Length > 50 Then
                                strPcsTmp &= .AnyNetworkClientOptions.Substring(0, 50)
                            Else
                                strPcsTmp &= .AnyNetworkClientOptions & Filler.Substring(0, 50 - .AnyNetworkClientOptions.Length)
                            End If
                        Else
                            strPcsTmp &= Filler.Substring(0, 50)
                        End If
                    Case 8

                        Dim strTMP As String = ""

                        ' The five options characters are written in the order ReadProfile
                        ' expects, followed by filler up to 50.
                        strTMP &= CInt(.CanCreateDB) * -1
                        strTMP &= CInt(.AutoCommit) * -1
                        strTMP &= CInt(.AnyIsNetworkClient) * -1
                        strTMP &= CInt(.Status)
                        strTMP &= CInt(.TrustedConnection) * -1

                        strPcsTmp &= strTMP & Filler.Substring(0, 50 - strTMP.Length)

                    Case 9
                        If .DBPath Is Nothing Then
                            ' A Nothing path is written as pure filler, which reads back as an
                            ' empty string.
                            strPcsTmp &= Filler.Substring(0, 265)
                        Else
                            strPcsTmp &= .DBPath & Filler.Substring(0, 265 - .DBPath.Length)
                        End If
                    Case 10
                        If .BabPath Is Nothing Then
                            strPcsTmp &= Filler.Substring(0, 265)
                        Else
                            strPcsTmp &= .BabPath & Filler.Substring(0, 265 - .BabPath.Length)
                        End If
                    Case 11
                        If .ReportsPath Is Nothing Then
                            strPcsTmp &= Filler.Substring(0, 265)
                        Else
                            strPcsTmp &= .ReportsPath & Filler.Substring(0, 265 - .ReportsPath.Length)
                        End If
                    Case 12
                        ' Only the part past the first 50 characters is stored here. A remainder
                        ' longer than 265 characters makes the filler length negative, and
                        ' Substring throws.
                        If String.IsNullOrEmpty(.AnyNetworkClientOptions) = False Then
                            If .AnyNetworkClientOptions.Length > 50 Then
                                strPcsTmp &= .AnyNetworkClientOptions.Substring(50) & Filler.Substring(0, 265 - .AnyNetworkClientOptions.Substring(50).Length)
                            Else
                                strPcsTmp &= Filler.Substring(0, 265)
                            End If
                        Else
                            strPcsTmp &= Filler.Substring(0, 265)
                        End If
                End Select
            Next
        End With

        Return strPcsTmp
    End Function

    ''' <summary>
    ''' The whole filler is appended so that FindFiller can locate the end of the value when the
    ''' record is read back.
    ''' </summary>
    Private Shared Function AddFiller(text As String) As String
        Return text & Filler
    End Function

    ''' <summary>
    ''' This is the reverse of Open. The plain text is cut at 0, 407, 672, 937 and 1202, each block
    ''' is encoded, and the results are padded to 820 and 540 characters.
    ''' </summary>
    Private Function EncodeData(tmpRes As String) As String
        Dim tvName As String = GetStringSection(tmpRes, 0, 407)
        Dim tName As String = GetStringSection(tmpRes, 407, 265)
        Dim towner As String = GetStringSection(tmpRes, 407 + 265, 265)
        Dim tcomputer As String = GetStringSection(tmpRes, 407 + (265 * 2), 265)
        Dim tPath As String = GetStringSection(tmpRes, 407 + (265 * 3), 265)

        Dim res As String

        tvName = Crypting.Encode(tvName)
        tName = Crypting.Encode(tName)
        towner = Crypting.Encode(towner)
        tcomputer = Crypting.Encode(tcomputer)
        tPath = Crypting.Encode(tPath)

        ' The fixed padded widths give every encoded line the same block positions that Open
        ' relies on when it splits the line again.
        res = tvName.PadRight(820)
        res &= tName.PadRight(540)
        res &= towner.PadRight(540)
        res &= tcomputer.PadRight(540)
        res &= tPath.PadRight(540)

        Return res
    End Function

    ''' <summary>
    ''' A fixed default password is applied only when none is set. The file is then written through
    ''' SaveData with the profiles the collection currently holds.
    ''' </summary>
    Private Sub CreateNewCesFile(filePath As String)
        If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentException("Es wurde kein Dateipfad übergeben!", NameOf(filePath))

        If String.IsNullOrEmpty(Password) Then Password = "PWCES"

        SaveData(filePath)
    End Sub

    Private Function GetLastVersion() As String
        Dim file As String = GetType(CesFile).Assembly.Location

        Dim achv As Version
        Dim fvi As FileVersionInfo
        fvi = FileVersionInfo.GetVersionInfo(file)
        achv = New Version(fvi.FileMajorPart, fvi.FileMinorPart, fvi.FileBuildPart, fvi.FilePrivatePart)
        Return achv.ToString(3)
    End Function
End Class
