''' <summary>
''' Report variable names. Variables.Update accepts a member and turns it into a key through
''' GetRptVariableName. Many members, such as ActualDate or BegQtr, appear with an "@" prefix as
''' keys that Variables.RefreshVariables recomputes; the rest change only through Update. Values are
''' implicit, so inserting a member renumbers the later ones.
''' </summary>
Public Enum RptVariables
    ActAdr
    ActByNbr
    ActCar
    ActCashJournalKey
    ActContact
    ActDocument
    ActDriver
    ActEmployee
    ActInvNumber
    ActInvRunNumber
    ActJournalizedNumber
    ActObjectNumber
    ActPartnumber
    ActProtocolKey
    ActTour
    ActualDate
    ActUser   'The Name which should be shown
    ActUserLogin
    ActWeighingKey
    BeginActualWeek
    BeginActualYear
    BeginDateBY
    BeginDateCompany
    BeginDateLast30Days
    BeginDateLast7Days
    BeginLastMonth ' of datetime now, not of the enddate
    BeginLastQuarter
    BeginLastSem
    BeginLastTrim
    BeginLastWeek
    BegMonth
    BegQtr
    BegSem
    BegTrim
    BusinessYearNr
    CompanyNr
    Debug
    EndActualWeek
    EndActualYear
    EndDateBY
    EndDateCompany
    EndLastMonth
    EndLastQuarter
    EndLastSem
    EndLastTrim
    EndLastWeek
    EndMonth
    EndQtr
    EndSem
    EndTrim
    Language
    SingleDoc
    Yesterday
End Enum
