' Describes one discoverable window for a combo box: the value is the full type name built from Ns
' and ClassName, and the display text is Title followed by ClassName. Example: Ns App.Ui,
' ClassName Report and Title Sales give the value App.Ui.Report and the display text Sales:
' Report.
Option Explicit On

Option Strict On
Imports Ixtelix.Core

Public Class WindowInfo
    Implements IComboBoxSource
    Public Property Ns As String
    Public Property ClassName As String
    Public Property Title As String

    Public ReadOnly Property WindowInformatiom As String
        Get
            Return Me.Title & ": " & Me.ClassName
        End Get
    End Property

    Public ReadOnly Property WinFullName As String
        Get
            Return (Ns & "." & ClassName)
        End Get
    End Property

    Public ReadOnly Property CboValueMember As Object Implements IComboBoxSource.CboValueMember
        Get
            Return Me.WinFullName
        End Get
    End Property

    Public ReadOnly Property CboDisplayMember As String Implements IComboBoxSource.CboDisplayMember
        Get
            Return Me.WindowInformatiom
        End Get
    End Property

    Public Sub New(_namespace As String, _className As String, _title As String)
        Me.Ns = _namespace
        Me.ClassName = _className
        Me.Title = _title
    End Sub

End Class
