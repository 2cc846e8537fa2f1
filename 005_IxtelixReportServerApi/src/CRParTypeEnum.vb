''' <summary>
''' Value kinds of a Crystal parameter as stored in tblASParameters.ParCrType: 0 to 6 are the values
''' of CrystalDecisions.Shared.ParameterValueKind (Number, Currency, Boolean, Date, String,
''' DateTime, Time). cSqlDetail is compared with ParameterType.ParType: 8 is
''' ParType.ChkTableComboBox, whose entries come from the report-data database.
''' </summary>
Public Enum CRParTypeEnum
    cInteger = 0
    cFloat = 1
    cBoolean = 2
    [cDate] = 3
    cString = 4
    cDateTime = 5
    cTime = 6
    cSqlDetail = 8
End Enum

''' <summary>
''' Parameter kinds (ParameterType.ParType) whose entries are held in tblASParameterDetails:
''' cDetail and cDetailIndex are the manual combo boxes (ParType 2 and 7), cSqlDetail the table
''' combo box (ParType 3) filled from the report-data database.
''' </summary>
Public Enum CRParDetailEnum
    cDetail = 2
    cSqlDetail = 3
    cDetailIndex = 7
End Enum
