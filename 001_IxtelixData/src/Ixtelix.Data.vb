''' <summary>
''' Repräsentiert die Methoden zur Behandlung von Ereignissen, in denen die Daten geändert oder kurz geändert wurden.
''' </summary>
''' <param name="sender">Auslöser.</param>
''' <param name="e">Ereignis-argumente.</param>
Public Delegate Sub DataHelperEventHandler(ByVal sender As Object, ByVal e As DataHelperEventArgs)

''' <summary>
''' Repräsentiert ein Command-Objekte.
''' </summary>
Public Delegate Sub AddRemoveMeEventHandler(sender As Object, e As AddRemoveMeEventArgs)
