' Copies the row, then adds a deep copy of each child selection while change events are muted;
' afterwards the copy's events are on and the source's earlier setting returns.
Imports System.ComponentModel.DataAnnotations

Partial Public Class ParameterDetail
  Public Function DeepCopy() As ParameterDetail
    Dim loading As Boolean = RaiseChangeEvents
    RaiseChangeEvents = False

    Dim copy As ParameterDetail = ShallowCopy(Of ParameterDetail)()
    copy.RaiseChangeEvents = False

    For Each item As ParamDetSelection In ParamDetSelections
      copy.ParamDetSelections.Add(item.DeepCopy())
    Next

    copy.RaiseChangeEvents = True
    RaiseChangeEvents = loading

    Return copy
  End Function
End Class
