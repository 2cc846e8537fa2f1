' Extends ProgressInfo with a second, subordinate progress channel made of a message, a value, a
' text, a range and an indeterminate flag. Each setter calls OnPropertyChanged only when the
' stored value really changes, so repeated assignments of the same value stay silent. The full
' constructor sends the main-channel arguments to the base constructor and sets the sub-channel
' ones through these setters. Equality compares values: two instances are equal when their runtime
' types match and every writable property found by TypeDescriptor holds an equal value.
Imports System.ComponentModel
Imports Ixtelix.Tasks

Public Class ExpImpProgressInfo
    Inherits ProgressInfo
    ''' <summary>
    ''' Leaves every sub-channel field at its initializer: SubValue 0, SubMinimum 0, SubMaximum 1
    ''' and SubIsIndeterminate False.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Defaults of -1 are stored unchanged, not treated as unset. For example, New(message:="Copy")
    ''' ends with SubValue -1, SubMinimum -1 and SubMaximum -1, which replace the 0 and 1
    ''' initializers that only the parameterless constructor keeps.
    ''' </summary>
    Public Sub New(Optional ByVal message As String = Nothing, Optional value As Double = -1D, Optional ByVal progressText As String = Nothing, Optional maximum As Double = -1D, Optional minimum As Double = -1D, Optional ByVal isIndeterminate As Boolean = False, Optional ByVal subMessage As String = Nothing, Optional subValue As Double = -1D, Optional ByVal subProgressText As String = Nothing, Optional subMaximum As Double = -1D, Optional subMinimum As Double = -1D, Optional subIsIndeterminate As Boolean = False, Optional ByVal cancelBtnIsDisabled As Boolean = False)
        MyBase.New(message, value, progressText, maximum, minimum, isIndeterminate, cancelBtnIsDisabled)
        Me.SubMessage = subMessage
        Me.SubValue = subValue
        Me.SubProgressText = subProgressText
        Me.SubMaximum = subMaximum
        Me.SubMinimum = subMinimum
        Me.SubIsIndeterminate = subIsIndeterminate
    End Sub
    Private _SubMessage As String
    Public Property SubMessage As String
        Get
            Return _SubMessage
        End Get
        Set(ByVal value As String)
            ' Object.Equals compares strings by content, so assigning the same text raises
            ' nothing. Nothing and an empty string count as different, so switching between them
            ' does raise the event.
            If Not Object.Equals(Me._SubMessage, value) Then
                Me._SubMessage = value
                OnPropertyChanged("SubMessage")
            End If
        End Set
    End Property
    Private _SubValue As Double = 0D
    Public Property SubValue As Double
        Get
            Return _SubValue
        End Get
        Set(ByVal value As Double)
            ' Object.Equals on boxed Doubles treats NaN as equal to NaN and 0.0 as equal to -0.0,
            ' so reassigning either of these raises no event.
            If Not Object.Equals(Me._SubValue, value) Then
                Me._SubValue = value
                OnPropertyChanged("SubValue")
            End If
        End Set
    End Property
    Private _SubProgressText As String
    Public Property SubProgressText As String
        Get
            Return _SubProgressText
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(Me._SubProgressText, value) Then
                Me._SubProgressText = value
                OnPropertyChanged("SubProgressText")
            End If
        End Set
    End Property
    Private _SubMaximum As Double = 1D
    Public Property SubMaximum As Double
        Get
            Return _SubMaximum
        End Get
        Set(ByVal value As Double)
            If Not Object.Equals(Me._SubMaximum, value) Then
                Me._SubMaximum = value
                OnPropertyChanged("SubMaximum")
            End If
        End Set
    End Property
    Private _SubMinimum As Double = 0D
    Public Property SubMinimum As Double
        Get
            Return _SubMinimum
        End Get
        Set(ByVal value As Double)
            If Not Object.Equals(Me._SubMinimum, value) Then
                Me._SubMinimum = value
                OnPropertyChanged("SubMinimum")
            End If
        End Set
    End Property
    Private _SubIsIndeterminate As Boolean = False
    Public Property SubIsIndeterminate As Boolean
        Get
            Return _SubIsIndeterminate
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(Me._SubIsIndeterminate, value) Then
                Me._SubIsIndeterminate = value
                OnPropertyChanged("SubIsIndeterminate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The runtime types must match exactly, so an instance of a derived type never equals an
    ''' ExpImpProgressInfo, even when all values are identical.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not Me.[GetType]().Equals(obj.[GetType]()) Then
            Return False
        End If
        ' TryCast cannot yield Nothing here, because the type check above has already passed.
        Return Equals(Me, TryCast(obj, ExpImpProgressInfo))
    End Function
    ''' <summary>
    ''' Walks every property that TypeDescriptor reports for objA's type, including those inherited
    ''' from ProgressInfo, and returns False at the first difference. A Nothing argument on either
    ''' side returns False, even when both are Nothing.
    ''' </summary>
    Public Overloads Shared Function Equals(ByVal objA As ExpImpProgressInfo, ByVal objB As ExpImpProgressInfo) As Boolean
        If objB Is Nothing OrElse objA Is Nothing OrElse Not objA.[GetType]().Equals(objB.[GetType]()) Then
            Return False
        End If
        For Each pd As PropertyDescriptor In TypeDescriptor.GetProperties(objA.[GetType]())
            ' Read-only properties are skipped, so values exposed only through them never affect
            ' equality.
            If Not pd.IsReadOnly AndAlso Not Object.Equals(pd.GetValue(objA), pd.GetValue(objB)) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
