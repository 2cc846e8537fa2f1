Imports System.Linq.Expressions, System.Reflection
Imports Ixtelix.Application.Logging, Ixtelix.Data, Ixtelix.Data.Core, Ixtelix.Data.SqlClient

Partial Public Class LicCheckManager
  Inherits Ixtelix.Data.Core.Manager(Of LicCheckManager, ManagerSettings, ManagerConnection)

End Class
