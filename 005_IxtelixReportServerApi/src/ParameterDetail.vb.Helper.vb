' Adds two read-only accessors: ReportServerManager returns Manager under a second name marked
' obsolete with a warning only, and Myself returns the instance itself as a browsable property.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Ixtelix.Data

Partial Public Class ParameterDetail
  Inherits DataRowObject(Of ReportServerManager)

  <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbCrLf & "Please use the ""Manager"" property from now on!", False),
   Browsable(False),
   [ReadOnly](True)>
  Public ReadOnly Property ReportServerManager() As ReportServerManager
    Get
      Return Manager
    End Get
  End Property

  <Browsable(True), [ReadOnly](True)>
  Public ReadOnly Property Myself As ParameterDetail
    Get
      Return Me
    End Get
  End Property

End Class
