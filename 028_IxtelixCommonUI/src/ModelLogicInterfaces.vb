' Declares the contracts between the UI windows and the model. ICommonManager exposes client and
' business-year collections, a current selection picked by number, and methods to add, save,
' refresh and delete, while IFibuManager does the same for fibu connections. Each item type
' commits or discards its own edits through Cancel, Save and Delete. The managers handle saving
' and refreshing whole collections.
Imports System.Collections.Generic

Public Interface ICommonManager
   ReadOnly Property RegistryKey() As String

   ReadOnly Property ClientsSrc() As IEnumerable(Of IClient)
   ReadOnly Property BusinessYearsSrc() As IEnumerable(Of IBusinessYear)

   ReadOnly Property CurrentClient() As IClient
   ReadOnly Property CurrentBusinessYear() As IBusinessYear

   ''' <summary>
   ''' Selection is by number, not by item; the chosen item is then read back through CurrentClient
   ''' or CurrentBusinessYear.
   ''' </summary>
   Sub SetClient(nbr As Integer)
   Sub SetBusinessYear(nbr As Integer)

   Function AddNewClient() As IClient
   Function AddNewBusinessYear() As IBusinessYear

   Function SaveClients() As Boolean
   Function SaveBusinessYears() As Boolean


   Sub RefreshClients()
   Sub RefreshBusinessYears()

   Function DeleteRefData(partialColName As String, colValue As Object) As Boolean


   Function CreateBookingGroupTable() As Boolean
   Function CreateNewBussinesYearTable() As Boolean

End Interface

''' <summary>
''' Möglicher FibuTyp
''' </summary>
Public Enum FibuType
   ''' <summary>
   ''' Values are explicit and skip 3 to 5, so an Integer converted to FibuType, such as a
   ''' GetFibuType result, may match no named member.
   ''' </summary>
   Sage = 1
   Mirus = 2
   Topal = 6
   MirusWeb = 7
End Enum

''' <summary>
''' Mögliche Komprimierungsoption
''' </summary>
Public Enum CompressOption
   None = 0
   CostCenter = 1
   Attachment = 2
End Enum

''' <summary>
''' Model shared logic for window or use control interaction with fibu connections
''' </summary>
Public Interface IFibuManager
   ReadOnly Property FibuConnectionsSrc As IEnumerable(Of IFibuConnection)
   Function AddNewFibuConnection() As IFibuConnection
   Function SaveFibuConnections() As Boolean
   Function RemoveFibuConnection(itm As IFibuConnection) As Boolean
   Sub RefreshFibuConnections()
   Function GetFibuType() As Integer
End Interface

''' <summary>
''' Model properties of one fibu connection
''' </summary>
Public Interface IFibuConnection

   Property FibuConnectionInfo As String
   Property FibuDateFrom As Date
   Property FibuDateTo As Date
   Property FibuNumberRange As String
   Property CompressOption As CompressOption
   Property IsCompressed As Boolean
   Sub Cancel()
   Sub Save()
   Function Delete() As Boolean
End Interface

''' <summary>
''' Model properties of one client
''' </summary>
Public Interface IClient
   ReadOnly Property ClientId() As Integer
   Property ClientName() As String
   Property ClientTxt() As String
   Sub Cancel()
   Sub Save()
   Function Delete() As Boolean
End Interface

''' <summary>
''' Model properties of one business year
''' </summary>
Public Interface IBusinessYear
   ReadOnly Property YearId() As Integer
   Property YearBeginning() As Date
   Property YearEnding() As Date
   Sub Cancel()
   Sub Save()
   Function Delete() As Boolean
End Interface
