Imports System

''' <summary>
''' Eine allgemeinere API des Datenzugriffes. Allgemein kann das für alle kommenden
''' Schnittstellen eingesetz werden die nach dem Aufsetzen diese Anbindung ansteuern
''' kann. 
''' </summary>
Public Interface IQuery

    ''' <summary>
    ''' Sind die Verbindungseinstellungen und der Mandant ausgewählt,
    ''' kann eine Abfrage gestartet werden. Zum Beispiel kann es notwendig sein 
    ''' das Exchange-Rate manuel festzulegen, sonst kann das System mehr fragen
    ''' und erst nach dieser Absage beginnt die Abfrage. 
    ''' </summary>
    Function IsReadyToQuery() As Boolean

    ''' <summary>
    ''' Das bevorzugte Setup der Verbindungseinstellung und der verschiedenen 
    ''' Verbindungsmöglichkeit.
    ''' </summary>
    Sub SetupBaseConnection()

    ''' <summary>
    ''' Nach dem Setup der Verbindung, wird der Mandann und Gjahr festgelegt.
    ''' </summary>
    Function SetupManGjahr() As Boolean

    ''' <summary>
    ''' Liefert die Verbindungseinstellungen. Es wird nur einen Satz Einstellungen angeboten.
    ''' </summary>
    Function GetConnectionSettings() As NConnection


    ''' <summary>
    ''' Das Setup einer Verbindung kann schnell ohne Eingabe der Verbindungseinstellungen 
    ''' vorgenommen werden. Gibt es bereits einen Rest der Verbindungseinstellungen, so wird 
    ''' nur noch die Password-Lücken angeboten zu füllen. 
    ''' </summary>
    Function ReadConnectionSettings(ByVal connectionSettings As NConnection,
                                    ByVal baseOnly As Boolean) As Boolean

    ''' <summary>
    ''' Eine Kontoliste angereichert mit strukturellen und nebenbei liegenden 
    ''' Daten. 
    ''' </summary>
    Function GetKontoList(Optional ByVal withoutBalanceSheetAcc As Boolean = False) As NResult(Of IEnumerable(Of NAccount))

    ''' <summary>
    ''' Eine Kostenstellenliste angereichert mit strukturellen und nebenbei liegenden 
    ''' Daten.
    ''' </summary>
    Function GetKostenstelleList() As NResult(Of IEnumerable(Of NAccount))

    ''' <summary>
    ''' Eine Buchungsliste. Kann auch nur die Erfolgwirksame Konten verwaltet werden.
    ''' </summary>
    Function GetBuchungList(Optional ByVal nurErfolg As Boolean = False) As NResult(Of IEnumerable(Of NBooking))

    ''' <summary>
    ''' Buchungsliste die im einem angegebenen Zeitraum liegen.
    ''' </summary>
    ''' <param name="mutDateFrom">Ab Buchungsdatum</param>
    ''' <param name="mutDateTo">Bis Buchungsdatum</param>
    ''' <param name="nurErfolg">Abfrage kann auch nur nach Aufwand- Ertragskonten gehen.</param>
    Function GetBuchungList(ByVal nurErfolg As Boolean,
                            ByVal mutDateFrom As Date,
                            ByVal mutDateTo As Date) As NResult(Of IEnumerable(Of NBooking))

    ''' <summary>
    ''' Unlike the dated GetBuchungList overload, this one has no nurErfolg flag, so the
    ''' implementation gets no request to limit the result to earnings accounts. Callers handle
    ''' NDelBooking separately from NBooking.
    ''' </summary>
    Function GetDelBuchungList(ByVal mutDateFrom As Date, 
                               ByVal mutDateTo As Date) As NResult(Of IEnumerable(Of NDelBooking))

    ''' <summary>
    ''' Importiert die Buchung in die Import-Tabellen, wenn dort die Funktion aktiviert ist. 
    ''' </summary>
    Function ImportBuchung(ByVal buchung As NBooking) As NResult(Of Integer)

    ''' <summary>
    ''' Bildet die Kontenplanstruktur ab.
    ''' </summary>
    Function GetKontenplanTree() As NResult(Of NPlanNode)

    ''' <summary>
    ''' Budget- Liste
    ''' </summary>
    Function GetBudgetList() As NResult(Of IEnumerable(Of NBudget))

    ''' <summary>
    ''' Import von list von Budgets. Diese werden auf vorhanden und nicht vorhanden
    ''' überprüft. 
    ''' </summary>
    Function ImportBudget(ByVal budgets As IEnumerable(Of NBudget)) As NResult

    ''' <summary>
    ''' Eine Liste der Perioden und dessen Perioden Nummer.
    ''' </summary>
    Function GetPeriodeList() As NResult(Of IEnumerable(Of NPeriod))

    ''' <summary>
    ''' Eine Liste der Nummernkreise für Kostenstellen und Konten. 
    ''' </summary>
    Function GetNrKreisList() As NResult(Of IEnumerable(Of NNrRange))
End Interface
