Namespace Global.Ixtelix.Data.ExportImportCore

    ''' <summary>
    ''' The products a dump header's Flavour number stands for, as DumpInfoViewModel reads them:
    ''' only OraVision dumps carry a BAB folder; OraVision, OraVisionSql and Optiplan dumps a
    ''' report folder (the numbers of FlavourType Obolus, Columna and Vastum).
    ''' </summary>
    Public Enum DumpFlavour
        None
        OraVision
        OraVisionSql
        Optiplan
    End Enum

End Namespace
