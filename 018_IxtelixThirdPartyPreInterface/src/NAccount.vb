''' <summary>
''' Plain account record with settable Id, Name, amounts, classification and Oid. The only computed
''' property is Balance, which ToString prints together with Id, Name and SubType.
''' </summary>
Public Class NAccount

    Private _Id As String
    Private _Name As String
    Private _Expense As Double
    Private _Revenue As Double
    Private _AccountingType As NAccountingType
    Private _SubType As NSubType
    Private _Oid As Guid

    Public Property Id As String
        Get
            Return _Id
        End Get
        Set(ByVal value As String)
            _Id = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Property Expense As Double
        Get
            Return _Expense
        End Get
        Set(ByVal value As Double)
            _Expense = value
        End Set
    End Property

    Public Property Revenue As Double
        Get
            Return _Revenue
        End Get
        Set(ByVal value As Double)
            _Revenue = value
        End Set
    End Property

    ''' <summary>
    ''' Computed on each read and never stored, so it follows later changes to either amount.
    ''' Revenue 150 and Expense 40 give 110, and an Expense greater than Revenue gives a negative
    ''' balance.
    ''' </summary>
    Public ReadOnly Property Balance As Double
        Get
            Return Revenue - Expense
        End Get
    End Property

    Public Property AccountingType As NAccountingType
        Get
            Return _AccountingType
        End Get
        Set(ByVal value As NAccountingType)
            _AccountingType = value
        End Set
    End Property

    Public Property SubType As NSubType
        Get
            Return _SubType
        End Get
        Set(ByVal value As NSubType)
            _SubType = value
        End Set
    End Property

    Public Property Oid As Guid
        Get
            Return _Oid
        End Get
        Set(ByVal value As Guid)
            _Oid = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Prints Balance rather than the two amounts, so accounts with equal balances but
        ' different revenue and expense look the same here.
        Return String.Format("NAcc:: Id: {0} Name: {1} Balance: {2} Subtype: {3}", Id, Name, Balance, SubType.ToString)
    End Function
End Class
