' Builds the child selection collection on first read from this detail and its manager, stores it
' as a relation object and returns the stored instance on each read.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Partial Public Class ParameterDetail

#Region "Child Tables"

  <DisplayName("Paramaterselektionsdetails"),
  Browsable(False)>
  Public ReadOnly Property ParamDetSelections As ParamDetSelections
    Get
      If GetRelObject(Of ParamDetSelections)(NameOf(ParamDetSelections)) Is Nothing Then
        SetRelObject(NameOf(ParamDetSelections), New ParamDetSelections(Manager, Me)) ' lazy load
      End If
      Return GetRelObject(Of ParamDetSelections)(NameOf(ParamDetSelections))
    End Get
  End Property

#End Region

End Class
