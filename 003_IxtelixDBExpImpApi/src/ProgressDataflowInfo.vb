' Extends ProgressInfo with two progress ranges, one for the whole database and one for the
' current table. It also carries descriptive text: the current action, a state, storage and output
' paths, a time and the database and table names. Every setter calls OnPropertyChanged only when
' the new value differs from the stored one. The full constructor gives the base class only
' neutral values plus isIndeterminate, then sets everything else through these setters. Equality
' compares values: matching runtime types and equal values in every writable property that
' TypeDescriptor reports.
Imports System.ComponentModel
Imports Ixtelix.Tasks

Public Class ProgressDataflowInfo
    Inherits ProgressInfo
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' The base receives a Nothing message, -1 for value, maximum and minimum, and no progress
    ''' text, so the progress shown by this class lives only in its own properties. Defaults of -1
    ''' are stored unchanged. For example, New(currentAction:="Export") ends with ValueTable,
    ''' MaximumTable, ValueDatabase and MaximumDatabase all at -1, not at the 0 and 1 initializers.
    ''' </summary>
    Public Sub New(Optional ByVal currentAction As String = Nothing, Optional ByVal progressState As String = Nothing, Optional ByVal fileStoragePath As String = Nothing, Optional ByVal fileOutputPath As String = Nothing, Optional ByVal time As String = Nothing, Optional ByVal databaseName As String = Nothing, Optional ByVal valueTable As Double = -1, Optional ByVal maximumTable As Double = -1, Optional ByVal minimumTable As Double = -1, Optional ByVal tableName As String = Nothing, Optional ByVal valueDatabase As Double = -1, Optional ByVal maximumDatabase As Double = -1, Optional ByVal minimumDatabase As Double = -1, Optional ByVal isIndeterminate As Boolean = False)
        MyBase.New(Nothing, -1D, Nothing, -1D, -1D, isIndeterminate, False)
        ' Assigning through the properties rather than the fields means a value equal to the
        ' field's current content raises no event, for example a Nothing string left unset.
        Me.Time = time
        Me.DatabaseName = databaseName
        Me.ValueTable = valueTable
        Me.MaximumTable = maximumTable
        Me.MinimumTable = minimumTable
        Me.TableName = tableName
        Me.ValueDatabase = valueDatabase
        Me.MaximumDatabase = maximumDatabase
        Me.MinimumDatabase = minimumDatabase
        ' IsIndeterminate is inherited from ProgressInfo, not declared here. The same value was
        ' already passed to MyBase.New above.
        Me.IsIndeterminate = isIndeterminate
        Me.CurrentAction = currentAction
        Me.ProgressState = progressState
        Me.FileStoragePath = fileStoragePath
        Me.FileOutputPath = fileOutputPath
    End Sub
    Private _Time As String
    Private _DatabaseName As String
    ''' <summary>
    ''' These initializers give both bars an empty 0-of-1 range. Only the parameterless constructor
    ''' keeps them, because the full constructor overwrites every one.
    ''' </summary>
    Private _ValueDatabase As Double = 0D
    Private _MaximumDatabase As Double = 1D
    Private _MinimumDatabase As Double = 0D
    Private _TableName As String
    Private _ValueTable As Double = 0D
    Private _MaximumTable As Double = 1D
    Private _MinimumTable As Double = 0D
    Private _CurrentAction As String
    Private _ProgressState As String
    Private _FileStoragePath As String
    Private _FileOutputPath As String

    Public Property DatabaseName As String
        Get
            Return Me._DatabaseName
        End Get
        Set(ByVal value As String)
            ' Object.Equals compares strings by content. Nothing and an empty string count as
            ' different, so switching between them raises a change event.
            If Not Object.Equals(Me._DatabaseName, value) Then
                Me._DatabaseName = value
                OnPropertyChanged("DatabaseName")
            End If
        End Set
    End Property

    Public Property Time As String
        Get
            Return Me._Time
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(Me._Time, value) Then
                Me._Time = value
                OnPropertyChanged("Time")
            End If
        End Set
    End Property

    Public Property TableName As String
        Get
            Return Me._TableName
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(Me._TableName, value) Then
                Me._TableName = value
                OnPropertyChanged("TableName")
            End If
        End Set
    End Property

    Public Property CurrentAction As String
        Get
            Return Me._CurrentAction
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(Me._CurrentAction, value) Then
                Me._CurrentAction = value
                OnPropertyChanged("CurrentAction")
            End If
        End Set
    End Property
    Public Property ProgressState As String
        Get
            Return Me._ProgressState
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(Me._ProgressState, value) Then
                Me._ProgressState = value
                OnPropertyChanged("ProgressState")
            End If
        End Set
    End Property
    Public Property FileStoragePath As String
        Get
            Return Me._FileStoragePath
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(Me._FileStoragePath, value) Then
                Me._FileStoragePath = value
                OnPropertyChanged("FileStoragePath")
            End If
        End Set
    End Property
    Public Property FileOutputPath As String
        Get
            Return Me._FileOutputPath
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(Me._FileOutputPath, value) Then
                Me._FileOutputPath = value
                OnPropertyChanged("FileOutputPath")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The maximum value of the progress bar for database progress
    ''' </summary>
    Public Property MaximumDatabase As Double
        Get
            Return Me._MaximumDatabase
        End Get
        Set(value As Double)
            ' Object.Equals on boxed Doubles treats NaN as equal to NaN and 0.0 as equal to -0.0,
            ' so reassigning either of these raises no event.
            If Not Object.Equals(Me._MaximumDatabase, value) Then
                Me._MaximumDatabase = value
                OnPropertyChanged("MaximumDatabase")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The minimum value of the progress bar for database progress
    ''' </summary>
    Public Property MinimumDatabase As Double
        Get
            Return Me._MinimumDatabase
        End Get
        Set(value As Double)
            ' Nothing checks that MinimumDatabase stays below MaximumDatabase, so a caller can
            ' leave the range inverted.
            If Not Object.Equals(Me._MinimumDatabase, value) Then
                Me._MinimumDatabase = value
                OnPropertyChanged("MinimumDatabase")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The current value of the database progress
    ''' </summary>
    Public Property ValueDatabase As Double
        Get
            Return Me._ValueDatabase
        End Get
        Set(value As Double)
            ' The value is not clamped to MinimumDatabase and MaximumDatabase. Setting 5 while the
            ' maximum is 1 stores 5 as it is.
            If Not Object.Equals(Me._ValueDatabase, value) Then
                Me._ValueDatabase = value
                OnPropertyChanged("ValueDatabase")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The maximum value of the progress bar for table progress
    ''' </summary>
    Public Property MaximumTable As Double
        Get
            Return Me._MaximumTable
        End Get
        Set(value As Double)
            If Not Object.Equals(Me._MaximumTable, value) Then
                Me._MaximumTable = value
                OnPropertyChanged("MaximumTable")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The minimum value of the progress bar for table progress
    ''' </summary>
    Public Property MinimumTable As Double
        Get
            Return Me._MinimumTable
        End Get
        Set(value As Double)
            If Not Object.Equals(Me._MinimumTable, value) Then
                Me._MinimumTable = value
                OnPropertyChanged("MinimumTable")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The current value of the progress bar for table progress
    ''' </summary>
    Public Property ValueTable As Double
        Get
            Return Me._ValueTable
        End Get
        Set(value As Double)
            ' Like ValueDatabase, this is stored without clamping to MinimumTable and
            ' MaximumTable.
            If Not Object.Equals(Me._ValueTable, value) Then
                Me._ValueTable = value
                OnPropertyChanged("ValueTable")
            End If
        End Set
    End Property
    Public Overrides Function Equals(obj As Object) As Boolean
        ' The runtime types must match exactly, so an instance of a derived type never equals a
        ' ProgressDataflowInfo, even when all values are identical.
        If obj Is Nothing OrElse Not Me.[GetType]().Equals(obj.[GetType]()) Then
            Return False
        End If
        ' TryCast cannot yield Nothing here, because the type check above has already passed.
        Return Equals(Me, TryCast(obj, ProgressDataflowInfo))
    End Function
    ''' <summary>
    ''' Uses reflection through TypeDescriptor on every call, reading each writable property of both
    ''' objects, including those inherited from ProgressInfo. A Nothing argument on either side
    ''' returns False, even when both are Nothing.
    ''' </summary>
    Public Overloads Shared Function Equals(ByVal objA As ProgressDataflowInfo, ByVal objB As ProgressDataflowInfo) As Boolean
        If objB Is Nothing OrElse objA Is Nothing OrElse Not objA.[GetType]().Equals(objB.[GetType]()) Then
            Return False
        End If
        For Each pd As PropertyDescriptor In TypeDescriptor.GetProperties(objA.[GetType]())
            ' Read-only properties are skipped, and the loop returns False at the first property
            ' whose values differ.
            If Not pd.IsReadOnly AndAlso Not Object.Equals(pd.GetValue(objA), pd.GetValue(objB)) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
