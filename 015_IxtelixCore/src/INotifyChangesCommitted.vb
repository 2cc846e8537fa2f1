''' <summary>
''' T is constrained to ChangesCommittedEventArgs, so handlers for derived argument types still get
''' the base data.
''' </summary>
Public Delegate Sub ChangesCommittedEventHandler(Of T As ChangesCommittedEventArgs)(ByVal sender As Object, ByVal e As T)

''' <summary>
''' Schnittstelle für das Abschließen von Bearbeitungen
''' </summary>
Public Interface INotifyChangesCommitted


    ''' <summary>
    ''' Bearbeitung annehmen
    ''' </summary>
    Sub AcceptChanges()


    ''' <summary>
    ''' Bearbeitung abweisen
    ''' </summary>
    Sub RejectChanges()

    ''' <summary>
    ''' Wird ausgelöst, wenn eine folgenschwere Änderung abgeschlossen ist (sodass bis zum Commit der Inhalt nicht verändert werden kann)
    ''' </summary>
    Event AcceptChangesCommitted As ChangesCommittedEventHandler(Of ChangesCommittedEventArgs)

    ''' <summary>
    ''' Wird ausgelöst, wenn der Bearbeitungsvorgang ohne Änderungen beendet wurde (sodass die Inhalte genauso sein müssen wie vor dem Commit)
    ''' </summary>
    Event RejectChangesCommitted As ChangesCommittedEventHandler(Of ChangesCommittedEventArgs)

End Interface

''' <summary>
''' Accept is value 0, so an unset CommittedAction field reads as Accept.
''' </summary>
Public Enum CommittedAction
    Accept
    Reject
End Enum
