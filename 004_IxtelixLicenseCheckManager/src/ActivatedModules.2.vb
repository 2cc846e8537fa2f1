Imports System.Security.Cryptography
Imports System.ComponentModel.DataAnnotations
Imports Ixtelix.Data
Imports Ixtelix.Data.Attributes
Imports Ixtelix.Data.Core
Imports Ixtelix.DataAdapter

''' <summary>
''' Entität <see cref="ActivatedModule" /> [DBTable(Subentity="ActivatedModule")]
''' </summary>
<Entity(Name:="ActivatedModule")>
Partial Public Class ActivatedModules

End Class
