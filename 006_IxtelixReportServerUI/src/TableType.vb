Namespace Base

    ''' <summary>
    ''' Values of tblASTables.TableType. Only MainTable (1) is in use; 2 (view) is reserved.
    ''' </summary>
    Friend Enum enuTableType As Integer
        MainTable = 1
    End Enum

End Namespace
