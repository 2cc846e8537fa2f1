''' <summary>
''' Holds an IStrategy and passes each ConvertToMigrationFormat call to it, so DoAlgorithm must be
''' set before converting.
''' </summary>
Friend Class Context
    Private mStrategy As IStrategy

    Public Property DoAlgorithm() As IStrategy
        Get
            Return mStrategy
        End Get
        Set(ByVal value As IStrategy)
            mStrategy = value
        End Set
    End Property

    Public Function ConvertToMigrationFormat(ByVal value As String) As String
        Return mStrategy.ConvertToMigrationFormat(value)
    End Function
End Class
