' Validates the arguments and starts an export. When MndNbr is non-zero, each listed table is
' first limited to rows whose flavour column equals it.
Imports System.Linq

Public Class Export : Inherits Arguments

  Public Sub New()
    Me.ProcessType = ImpExpProcess.Export
  End Sub

  Public Function Start() As Boolean

    If Not GlobalValidations.Validate(Me, False, False) Then
      Return False
    End If

    If Me.MndNbr <> 0 Then
      For Each tbl As TableInfo In Me.TblNamesList
        For Each col As ColumnInfo In tbl.ColumnInfos
          ' Only the first column per table whose lowercased name equals the flavour's first
          ' column name sets Where, for example [Col] = 12.
          If col.ColName.ToLower = GlobalValidations.FlavourColumns(Me.Flavour)(0) Then
            tbl.Where = String.Format("[{0}] = {1}", col.ColName, Me.MndNbr)
            Exit For
          End If
        Next
      Next
    End If

    Return ArgumentsExtension.Start(Me)

  End Function

End Class
