''' <summary>
''' COM-visible with a fixed GUID, so the numeric values are part of the COM contract and must
''' stay stable. The Description text is the display label, and None holds the selection prompt.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.Guid("7a66d066-7a3c-400c-b407-da02a3e78fdb")>
Public Enum Products

#Region "Eigenschaften"

    ''' <summary>
    ''' please select a item
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.Description("<Bitte ein Produkt wählen>")>
    None = 0

#Region "Abbuchungsaufträge"
    ''' <summary>
    ''' IXTELIX Anbu Advanced
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.Description("Anbu")>
    Anbu = 25
#End Region

    ''' <summary>
    ''' IXTELIX Kore mandantFaehig based
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.Description("Kore")>
    Kore = 21

    ''' <summary>
    ''' IXTELIX DB-Interface
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.Description("DB-Schnittstelle")>
    DBInterface = 31

    ''' <summary>
    ''' Benutzerverwaltung (Security) der Anlagenbuchhaltung, Kostenrechnung und DB-Schnittstelle
    ''' </summary>
    <System.ComponentModel.Description("Anlagen Admin")>
    AnlagenAdmin = 26
    <System.ComponentModel.Description("Obolus Admin")>
    ObolusAdmin = 22
    <System.ComponentModel.Description("DB-Export")>
    DbExport = 32

    ''' <summary>
    ''' Profile der Benutzerverwaltung (Users-Tabelle)
    ''' </summary>
    <System.ComponentModel.Description("Security")>
    Security = 40

#End Region

End Enum 'Enum Global.Ixtelix.Ces.Api.Products
