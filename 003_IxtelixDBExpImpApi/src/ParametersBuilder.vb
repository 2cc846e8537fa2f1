''' <summary>
''' Fluent builder for a ParametersOfArgs. Each Add method stores one value through a private setter
''' and returns the same instance, so calls can be chained in any order. Build hands the builder
''' itself to the ParametersOfArgs constructor, which copies the current values. Nothing is
''' validated. A value that was never added keeps its default, which is Nothing for strings and the
''' list and 0 for integers. A repeated Add overwrites the earlier value. The builder can be reused:
''' a later Build returns a new object holding the values set by then. The table-name list is passed
''' on by reference, not duplicated.
''' </summary>
Friend Class ParametersBuilder
    Private mImportExport As String
    Private mFlavour As Integer
    Private mSilent As String
    Private mBdName As String
    Private mImpexname As String
    Private mLog As String
    Private mMndname As String
    Private mBuyr As Integer
    Private mBdtype As Integer
    Private mConn As Integer
    Private mLogin As String
    Private mPw As String
    Private mObdc As String
    Private mServer As String
    Private mTblnamesList As List(Of String)
    Private mCrypted As String
    Private mLoadType As String
    Private mBabDir As String
    Private mZipDir As String
    Private mRptDir As String
    Private mVersion As String
    Private mBabPath As String

    Public Property ImportExport As String
        Get
            Return mImportExport
        End Get
        Private Set(ByVal value As String)
            mImportExport = value
        End Set
    End Property
    Public Property Flavour As Integer
        Get
            Return mFlavour
        End Get
        Private Set(ByVal value As Integer)
            mFlavour = value
        End Set
    End Property
    Public Property Silent As String
        Get
            Return mSilent
        End Get
        Private Set(ByVal value As String)
            mSilent = value
        End Set
    End Property
    Public Property BdName As String
        Get
            Return mBdName
        End Get
        Private Set(ByVal value As String)
            mBdName = value
        End Set
    End Property
    Public Property Impexname As String
        Get
            Return mImpexname
        End Get
        Private Set(ByVal value As String)
            mImpexname = value
        End Set
    End Property
    Public Property Log As String
        Get
            Return mLog
        End Get
        Private Set(ByVal value As String)
            mLog = value
        End Set
    End Property
    Public Property Mndname As String
        Get
            Return mMndname
        End Get
        Private Set(ByVal value As String)
            mMndname = value
        End Set
    End Property
    Public Property Buyr As Integer
        Get
            Return mBuyr
        End Get
        Private Set(ByVal value As Integer)
            mBuyr = value
        End Set
    End Property
    Public Property Bdtype As Integer
        Get
            Return mBdtype
        End Get
        Private Set(ByVal value As Integer)
            mBdtype = value
        End Set
    End Property
    Public Property Conn As Integer
        Get
            Return mConn
        End Get
        Private Set(ByVal value As Integer)
            mConn = value
        End Set
    End Property
    Public Property Login As String
        Get
            Return mLogin
        End Get
        Private Set(ByVal value As String)
            mLogin = value
        End Set
    End Property
    Public Property Pw As String
        Get
            Return mPw
        End Get
        Private Set(ByVal value As String)
            mPw = value
        End Set
    End Property
    Public Property Obdc As String
        Get
            Return mObdc
        End Get
        Private Set(ByVal value As String)
            mObdc = value
        End Set
    End Property
    Public Property Server As String
        Get
            Return mServer
        End Get
        Private Set(ByVal value As String)
            mServer = value
        End Set
    End Property
    Public Property TblnamesList As List(Of String)
        Get
            Return mTblnamesList
        End Get
        Private Set(ByVal value As List(Of String))
            mTblnamesList = value
        End Set
    End Property
    Public Property Crypted As String
        Get
            Return mCrypted
        End Get
        Private Set(ByVal value As String)
            mCrypted = value
        End Set
    End Property
    Public Property LoadType As String
        Get
            Return mLoadType
        End Get
        Private Set(ByVal value As String)
            mLoadType = value
        End Set
    End Property
    Public Property BabDir As String
        Get
            Return mBabDir
        End Get
        Private Set(ByVal value As String)
            mBabDir = value
        End Set
    End Property
    Public Property ZipDir As String
        Get
            Return mZipDir
        End Get
        Private Set(ByVal value As String)
            mZipDir = value
        End Set
    End Property
    Public Property RptDir As String
        Get
            Return mRptDir
        End Get
        Private Set(ByVal value As String)
            mRptDir = value
        End Set
    End Property
    Public Property Version As String
        Get
            Return mVersion
        End Get
        Private Set(ByVal value As String)
            mVersion = value
        End Set
    End Property
    Public Property BabPath As String
        Get
            Return mBabPath
        End Get
        Private Set(ByVal value As String)
            mBabPath = value
        End Set
    End Property

    Public Function AddImportExport(ByVal value As String) As ParametersBuilder
        ImportExport = value
        Return Me
    End Function

    Public Function AddFlavour(ByVal value As Integer) As ParametersBuilder
        Flavour = value
        Return Me
    End Function

    Public Function AddSilent(ByVal value As String) As ParametersBuilder
        Silent = value
        Return Me
    End Function

    Public Function AddBdName(ByVal value As String) As ParametersBuilder
        BdName = value
        Return Me
    End Function

    Public Function AddImpexname(ByVal value As String) As ParametersBuilder
        Impexname = value
        Return Me
    End Function

    Public Function AddLog(ByVal value As String) As ParametersBuilder
        Log = value
        Return Me
    End Function

    Public Function AddMndname(ByVal value As String) As ParametersBuilder
        Mndname = value
        Return Me
    End Function

    Public Function AddBuyr(ByVal value As Integer) As ParametersBuilder
        Buyr = value
        Return Me
    End Function

    Public Function AddBdtype(ByVal value As Integer) As ParametersBuilder
        Bdtype = value
        Return Me
    End Function

    Public Function AddConn(ByVal value As Integer) As ParametersBuilder
        Conn = value
        Return Me
    End Function

    Public Function AddLogin(ByVal value As String) As ParametersBuilder
        Login = value
        Return Me
    End Function

    Public Function AddPw(ByVal value As String) As ParametersBuilder
        Pw = value
        Return Me
    End Function

    Public Function AddObdc(ByVal value As String) As ParametersBuilder
        Obdc = value
        Return Me
    End Function

    Public Function AddServer(ByVal value As String) As ParametersBuilder
        Server = value
        Return Me
    End Function

    Public Function AddTblnamesList(ByVal value As List(Of String)) As ParametersBuilder
        TblnamesList = value
        Return Me
    End Function

    Public Function AddCrypted(ByVal value As String) As ParametersBuilder
        Crypted = value
        Return Me
    End Function

    Public Function AddLoadType(ByVal value As String) As ParametersBuilder
        LoadType = value
        Return Me
    End Function

    Public Function AddBabDir(ByVal value As String) As ParametersBuilder
        BabDir = value
        Return Me
    End Function

    Public Function AddZipDir(ByVal value As String) As ParametersBuilder
        ZipDir = value
        Return Me
    End Function

    Public Function AddRptDir(ByVal value As String) As ParametersBuilder
        RptDir = value
        Return Me
    End Function

    Public Function AddBabPath(ByVal value As String) As ParametersBuilder
        BabPath = value
        Return Me
    End Function

    Public Function Build() As ParametersOfArgs
        Return New ParametersOfArgs(Me)
    End Function
End Class
