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

    ''' <summary>
    ''' The web service connector (InterfaceMir) names a successful call Accepted or DataRecived_OK:
    ''' both are Success, and unkownError is UnknownError. Its other codes follow from 66 on.
    ''' </summary>
    Accepted = Success
    DataRecived_OK = Success
    unkownError = UnknownError
    Data_Empty = 66
    Failed
    ParameterError
    PartialSuccess
    exceptionOccured
    invalidMirusDataset

End Enum
