''' <summary>
''' Repräsentiert die Methoden zur Behandlung von Ereignissen, in denen der Verbindungszeichenfolge erstellt wird.
''' </summary>
Public Delegate Sub ConnectionStringEventHandler(sender As Object, e As ConnectionStringEventArgs)
