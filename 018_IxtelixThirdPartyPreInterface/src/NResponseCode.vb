''' <summary>
''' Erweiterte Informationen für Fehlercodes werden hier definiert. 
''' </summary>
Public Enum NResponseCode
    ''' <summary>
    ''' Values count up from 60: Success is 61, SpecificError 62, UnknownError 63, NoFibuMandant 64
    ''' and AlreadyBooked 65.
    ''' </summary>
    None = 60

    Success

    ''' <summary>
    ''' Alle nicht weiter spezifizierbare Fehler.
    ''' </summary>
    SpecificError

    UnknownError

    NoFibuMandant

    AlreadyBooked

End Enum
