
' Immutable snapshot of a ParametersBuilder. The constructor reads each builder property once into
' a ReadOnly field, so the values cannot be reassigned after construction, even if the builder
' changes later. The only behaviour beyond the getters is Print, which renders every held value as
' one multi-line text block for display or logging.
#Region "Parameters of args"
Friend Class ParametersOfArgs
    ''' <summary>
    ''' The builder must not be Nothing, because its first property access would throw. TblnamesList
    ''' copies only the reference, so this object and the builder share one list, and later changes
    ''' to that list's contents show up here too.
    ''' </summary>
    Public Sub New(ByVal builder As ParametersBuilder)
        mImportExport = builder.ImportExport
        mFlavour = builder.Flavour
        mSilent = builder.Silent
        mBdName = builder.BdName
        mImpexname = builder.Impexname
        mLog = builder.Log
        mMndname = builder.Mndname
        mBuyr = builder.Buyr
        mBdtype = builder.Bdtype
        mConn = builder.Conn
        mLogin = builder.Login
        mPw = builder.Pw
        mObdc = builder.Obdc
        mServer = builder.Server
        mTblnamesList = builder.TblnamesList
        mCrypted = builder.Crypted
        mLoadType = builder.LoadType
        mBabDir = builder.BabDir
        mZipDir = builder.ZipDir
        mRptDir = builder.RptDir
        mBabPath = builder.BabPath
    End Sub

    Private ReadOnly mImportExport As String
    Public ReadOnly Property ImportExport As String
        Get
            Return mImportExport
        End Get
    End Property
    Private ReadOnly mFlavour As Integer
    Public ReadOnly Property Flavour As Integer
        Get
            Return mFlavour
        End Get
    End Property
    Private ReadOnly mSilent As String
    Public ReadOnly Property Silent As String
        Get
            Return mSilent
        End Get
    End Property
    Private ReadOnly mBdName As String
    Public ReadOnly Property BdName As String
        Get
            Return mBdName
        End Get
    End Property
    Private ReadOnly mImpexname As String
    Public ReadOnly Property Impexname As String
        Get
            Return mImpexname
        End Get
    End Property
    Private ReadOnly mLog As String
    Public ReadOnly Property Log As String
        Get
            Return mLog
        End Get
    End Property
    Private ReadOnly mMndname As String
    Public ReadOnly Property Mndname As String
        Get
            Return mMndname
        End Get
    End Property
    Private ReadOnly mBuyr As Integer
    Public ReadOnly Property Buyr As Integer
        Get
            Return mBuyr
        End Get
    End Property
    Private ReadOnly mBdtype As Integer
    Public ReadOnly Property Bdtype As Integer
        Get
            Return mBdtype
        End Get
    End Property
    Private ReadOnly mConn As Integer
    Public ReadOnly Property Conn As Integer
        Get
            Return mConn
        End Get
    End Property
    Private ReadOnly mLogin As String
    Public ReadOnly Property Login As String
        Get
            Return mLogin
        End Get
    End Property
    Private ReadOnly mPw As String
    Public ReadOnly Property Pw As String
        Get
            Return mPw
        End Get
    End Property
    Private ReadOnly mObdc As String
    Public ReadOnly Property Obdc As String
        Get
            Return mObdc
        End Get
    End Property
    Private ReadOnly mServer As String
    Public ReadOnly Property Server As String
        Get
            Return mServer
        End Get
    End Property
    ''' <summary>
    ''' ReadOnly fixes which list is held, not what the list contains. Any code holding the same
    ''' reference can still add or remove names.
    ''' </summary>
    Private ReadOnly mTblnamesList As List(Of String)
    Public ReadOnly Property TblnamesList As List(Of String)
        Get
            Return mTblnamesList
        End Get
    End Property
    Private ReadOnly mCrypted As String
    Public ReadOnly Property Crypted As String
        Get
            Return mCrypted
        End Get
    End Property
    Private ReadOnly mLoadType As String
    Public ReadOnly Property LoadType As String
        Get
            Return mLoadType
        End Get
    End Property
    Private ReadOnly mBabDir As String
    Public ReadOnly Property BabDir As String
        Get
            Return mBabDir
        End Get
    End Property
    Private ReadOnly mZipDir As String
    Public ReadOnly Property ZipDir As String
        Get
            Return mZipDir
        End Get
    End Property
    Private ReadOnly mRptDir As String
    Public ReadOnly Property RptDir As String
        Get
            Return mRptDir
        End Get
    End Property
    Private ReadOnly mBabPath As String
    Public ReadOnly Property BabPath As String
        Get
            Return mBabPath
        End Get
    End Property

    ''' <summary>
    ''' Joining with &amp; turns Nothing strings into empty text and Integers into digits. Unset
    ''' string fields therefore print as blank values, and unset numbers print as 0. The literal
    ''' spans several source lines, so its line breaks and leading spaces become part of the
    ''' returned text. The table names are rendered by ConvertListToString with ", " passed as the
    ''' separator.
    ''' </summary>
    Public Function Print() As String
        Return "Design Pattern Build { 
        ImportExport: " & ImportExport & "
        Flavour: " & Flavour & "
        Silent: " & Silent & "
        BdName: " & BdName & "
        Impexname: " & Impexname & "
        Log: " & Log & "
        Mndname: " & Mndname & "
        Buyr: " & Buyr & "
        Bdtype: " & Bdtype & "
        Conn: " & Conn & "
        Login: " & Login & "
        Pw: " & Pw & "
        Obdc: " & Obdc & "
        Server: " & Server & "
        Tblnames: " & ConvertListToString(TblnamesList, ", ") & "
        Crypted: " & Crypted & "
        LoadType: " & LoadType & "
        BabDir: " & BabDir & "
        ZipDir: " & ZipDir & "
        RptDir: " & RptDir & "
        BabPath: " & BabPath & "
}"
    End Function
End Class
#End Region
