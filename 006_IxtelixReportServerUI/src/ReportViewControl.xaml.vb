Imports System.ComponentModel
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Ixtelix.Windows.Controls.Core
Imports Ixtelix.ReportServer.Api


Partial Class ReportViewControl

  Public Sub New()

    ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)

    ' DieFolgende Zeile ist für den Designer erforderlich.
    InitializeComponent()

  End Sub


  ' Sichert die Steuerelemente so, daß her kein direkter Zugriff 
  ' auf das Objekt erlaubt ist.

  Private ReadOnly Property View As View
    Get
      ' Nothing whenever the DataContext is not a View, so callers must check it first.
      Return TryCast(Me.DataContext, View)

    End Get
  End Property

End Class
