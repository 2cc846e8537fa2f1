Imports System.ComponentModel

''' <summary>
''' A parameterless instance starts with Value 0, Maximum 1, Minimum 0 and cancel disabled. The
''' other constructor defaults the numbers to -1 and leaves cancel enabled.
''' </summary>
Public Class ProgressInfo
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Takes no arguments and sets nothing, so the field initializers supply every starting value;
    ''' a call with no arguments binds here, not to the optional-argument overload, because Visual
    ''' Basic prefers the candidate that needs no omitted optional arguments.
    ''' </summary>
    Public Sub New()
    End Sub


    Public Sub New(Optional ByVal message As String = Nothing,
                   Optional ByVal value As Double = -1.0,
                   Optional ByVal progressText As String = Nothing,
                   Optional ByVal maximum As Double = -1.0,
                   Optional ByVal minimum As Double = -1.0,
                   Optional ByVal isIndeterminate As Boolean = False,
                   Optional ByVal cancelBtnIsDisabled As Boolean = False)

        ' Each assignment goes through its property setter, so a value that differs from the field
        ' initializer raises PropertyChanged, though no handler can be attached yet at this point;
        ' with all defaults, Value, Maximum and Minimum become -1 and CancelBtnIsDisabled becomes
        ' False.
        Me.Message = message
        Me.Value = value
        Me.ProgressText = progressText
        Me.Maximum = maximum
        Me.Minimum = minimum
        Me.IsIndeterminate = isIndeterminate
        Me.CancelBtnIsDisabled = cancelBtnIsDisabled

    End Sub


#Region " PROPERTY "

    Private _Message As String
    Public Property Message As String
        Get
            Return Me._Message
        End Get
        Set(value As String)
            ' Each setter raises PropertyChanged only when the value actually changes.
            If Equals(Me._Message, value) Then Exit Property
            Me._Message = value
            Me.OnPropertyChanged("Message")
        End Set
    End Property

    Private _Value As Double = 0.0
    Public Property Value As Double
        Get
            Return Me._Value
        End Get
        Set(value As Double)
            ' Boxed doubles compare through Double.Equals, so assigning NaN over NaN counts as no
            ' change and raises nothing.
            If Equals(Me._Value, value) Then Exit Property
            Me._Value = value
            Me.OnPropertyChanged("Value")
        End Set
    End Property

    Private _ProgressText As String
    Public Property ProgressText As String
        Get
            Return Me._ProgressText
        End Get
        Set(value As String)
            If Equals(Me._ProgressText, value) Then Exit Property
            Me._ProgressText = value
            Me.OnPropertyChanged("ProgressText")
        End Set
    End Property

    Private _Maximum As Double = 1.0
    Public Property Maximum As Double
        Get
            Return Me._Maximum
        End Get
        Set(value As Double)
            If Equals(Me._Maximum, value) Then Exit Property
            Me._Maximum = value
            Me.OnPropertyChanged("Maximum")
        End Set
    End Property

    Private _Minimum As Double = 0.0
    Public Property Minimum As Double
        Get
            Return Me._Minimum
        End Get
        Set(value As Double)
            If Equals(Me._Minimum, value) Then Exit Property
            Me._Minimum = value
            Me.OnPropertyChanged("Minimum")
        End Set
    End Property

    Private _IsIndeterminate As Boolean = False
    Public Property IsIndeterminate As Boolean
        Get
            Return Me._IsIndeterminate
        End Get
        Set(value As Boolean)
            If Equals(Me._IsIndeterminate, value) Then Exit Property
            Me._IsIndeterminate = value
            Me.OnPropertyChanged("IsIndeterminate")
        End Set
    End Property

    ''' <summary>
    ''' The parameterless constructor leaves this True, while the optional-argument constructor
    ''' overwrites it with its own default of False.
    ''' </summary>
    Private _CancelBtnIsDisabled As Boolean = True
    Public Property CancelBtnIsDisabled As Boolean
        Get
            Return Me._CancelBtnIsDisabled
        End Get
        Set(value As Boolean)
            If Equals(Me._CancelBtnIsDisabled, value) Then Exit Property
            Me._CancelBtnIsDisabled = value
            Me.OnPropertyChanged("CancelBtnIsDisabled")
        End Set
    End Property

#End Region

#Region " EQUALIFY "

    ''' <summary>
    ''' Equal only for objects of exactly the same runtime type.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' A derived instance never equals a base instance, even when every property matches.
        If obj Is Nothing OrElse
           Not Me.GetType.Equals(obj.GetType) Then Return False
        ' The runtime types already match here, so the TryCast cannot return Nothing.
        Return ProgressInfo.Equals(Me, TryCast(obj, ProgressInfo))
    End Function


    ''' <summary>
    ''' Two Nothing arguments still compare False. Only writable properties are compared, found
    ''' through TypeDescriptor on every call, so subclass properties take part too.
    ''' </summary>
    Public Overloads Shared Function Equals(ByVal objA As ProgressInfo, ByVal objB As ProgressInfo) As Boolean

        ' Rejects Nothing on either side first, so the comparison below can read properties from
        ' both objects.
        If objB Is Nothing OrElse
           (objA Is Nothing OrElse Not objA.GetType.Equals(objB.GetType)) Then Return False

        ' GetProperties lists properties only, so the PropertyChanged event is never compared.
        Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(objA.GetType)

        For Each [property] As PropertyDescriptor In properties
            ' Values compare with Object.Equals, so two instances whose ProgressText differs ("a"
            ' against "b") give False, while two Nothing messages still match.
            If Not [property].IsReadOnly AndAlso
               Not Equals([property].GetValue(objA), [property].GetValue(objB)) Then Return False
        Next

        ' Reached only when every writable property matched.
        Return True

    End Function

#End Region

#Region " INotifyPropertyChanged "

    ''' <summary>
    ''' Raises the event synchronously on the thread that ran the setter, so handlers finish before
    ''' the setter returns.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region
End Class
