' A single shared instance relays notices that a DataTable was cleared or loaded. Data code calls
' OnDataTableCleared or OnDataTableLoaded with the owning object's instance id and the table's
' names. Every subscriber of the matching event then receives those values wrapped in a
' DataHelperEventArgs. The instance is created on first access to Instance and reused afterwards.
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.Data

''' <summary>
''' Provides additional data-access helper functions.  
''' </summary>
Friend Class DataHelper
    Private Shared _instance As DataHelper
    Private Shared ReadOnly _lock As New Object

    Private Sub New()

    End Sub

    Public Shared ReadOnly Property Instance As DataHelper
        Get
            ' The check and the creation both sit inside the lock, so threads that read Instance
            ' for the first time at once all get the same object.
            SyncLock _lock
                If _instance Is Nothing Then
                    _instance = New DataHelper
                End If
            End SyncLock

            Return _instance
        End Get
    End Property

    Friend Sub OnDataTableCleared(sender As Object,
                                  instanceId As Guid,
                                  dataTableName As String,
                                  sqlTableName As String,
                                  dataTable As DataTable)
        ' An empty id is refused with ArgumentNullException before any handler runs, so handlers
        ' reached through this method see a non-empty id. The table arguments are passed on
        ' unchecked.
        If instanceId = Guid.Empty Then
            Throw New ArgumentNullException("instanceId")
        End If

        RaiseEvent DataTableCleared(sender,
                                    New DataHelperEventArgs(instanceId,
                                                            dataTableName,
                                                            sqlTableName,
                                                            dataTable))
    End Sub

    Friend Sub OnDataTableLoaded(sender As Object, 
                                 instanceId As Guid, 
                                 dataTableName As String, 
                                 sqlTableName As String, 
                                 dataTable As DataTable)
        ' Same rule as for the cleared notice: an empty id throws and no DataTableLoaded handler
        ' is called.
        If instanceId = Guid.Empty Then
            Throw New ArgumentNullException("instanceId")
        End If

        RaiseEvent DataTableLoaded(sender, 
                                    New DataHelperEventArgs(instanceId, 
                                                         dataTableName, 
                                                         sqlTableName, 
                                                         dataTable))
    End Sub

    Public Event DataTableCleared As DataHelperEventHandler

    Public Event DataTableLoaded As DataHelperEventHandler
End Class
