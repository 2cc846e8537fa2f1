Public Delegate Sub HasChangesEventHandler(ByVal sender As Object, ByVal e As HasChangesEventArgs)


''' <summary>
''' Schnittstelle, welche gemeldet, ob sich eine Eigenschaft, eine Abhängigkeit oder was auch immer verändert hast bzw. gibt diese zurück?
''' </summary>
Public Interface INotifyHasChanges

    ''' <summary>
    ''' Gibt an, ob seit einem bestimmten Zeitpunkt etwas Relevantes verändert wurde
    ''' </summary>
    ReadOnly Property HasChanges As Boolean

    ''' <summary>
    ''' Stell fest, dass seit einem bestimmten Zeitpunkt etwas Relevantes verändert wurde
    ''' </summary>
    Sub SetHasChanges()

    ''' <summary>
    ''' Stell fest, dass absolut nichts verändert wurde
    ''' </summary>
    Sub SetNoHasChanges()

    ''' <summary>
    ''' This event uses the non-generic delegate, so handlers always receive HasChangesEventArgs
    ''' itself.
    ''' </summary>
    Event HasChangesChanged As HasChangesEventHandler

End Interface
