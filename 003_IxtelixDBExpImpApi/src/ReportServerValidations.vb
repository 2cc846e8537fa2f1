''' <summary>
''' Requires RptDir, then clears BabDir, MndNbr and Buyr. For exports whose header OptionCode is
''' from 2 to 5 inclusive, the table list must not be empty, and each table except
''' tblASParameterTypes (compared case-insensitively) needs a Where filter. The first failure shows
''' an error, with Silent passed on, and returns False; the clearing is done on the argument object
''' itself and stays even when a later check fails.
''' </summary>
Friend Module ReportServerValidations

    Friend Function ReportServerValidation(args As Arguments) As Boolean

        If String.IsNullOrWhiteSpace(args.RptDir) Then
            ShowError($"{GlobalStrings.TheFollowingParametersAreMissing}{vbCrLf}-rptdir : {args.RptDir}", args.Silent)
            Return False
        End If

        If Not String.IsNullOrWhiteSpace(args.BabDir) Then args.BabDir = ""
        If Not args.MndNbr = 0 Then args.MndNbr = 0
        If Not args.Buyr = 0 Then args.Buyr = 0

        If args.ProcessType = ImpExpProcess.Export AndAlso
            (args.DumpHeader.OptionCode >= 2 And args.DumpHeader.OptionCode <= 5) Then
            If args.TblNamesList Is Nothing OrElse args.TblNamesList.Count = 0 Then
                ShowError(GlobalStrings.ValidationTblNamesListFlavour5NotExists, args.Silent)
                Return False
            Else
                For Each ti As TableInfo In args.TblNamesList
                    If Not String.Equals(ti.TableName, "tblASParameterTypes", StringComparison.CurrentCultureIgnoreCase) Then
                        If String.IsNullOrWhiteSpace(ti.Where) Then
                            ShowError(GlobalStrings.ValidationTblNamesListFlavour5NoWhere, args.Silent)
                            Return False
                        End If
                    End If
                Next
            End If
        End If
        Return True

    End Function

End Module
