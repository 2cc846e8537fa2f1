Imports System.Runtime.InteropServices

''' <summary>
''' COM clients bind to this Guid and the member order, so changing either breaks existing clients.
''' </summary>
<ComVisible(True)>
<System.Runtime.InteropServices.Guid("496e367c-30da-444e-ba60-1cf98c1eda44")>
Public Interface IImport
    Property App As Object

    ''' <summary>
    ''' Kicks of the setup of a connection. A window pop-up to enter all needed
    ''' information like server name, port, etc is displayed. The settings are
    ''' saved. The same connection und username and dbname. It only asks the user
    ''' for passwords. 
    ''' </summary>
    Sub SetupBaseConnection()

    ''' <summary>
    ''' Starts to setup the connection only require pwd and user
    ''' </summary>
    Sub SetupConnection()

    ''' <summary>
    ''' Opens a connection manager to manage servernames and so on.
    ''' </summary>
    Sub OpenConnectionManager()

    Sub ImportAccounts()

    Function Initialize() As Boolean

End Interface
