''' <summary>
''' Checks the arguments for this process: BabDir is required, Buyr must not be 0 for exports, and
''' RptDir is required when MndNbr is 0 but cleared when it is not. The first failure shows one
''' error naming the missing parameter, with Silent passed on, and returns False.
''' </summary>
Friend Module ObolusValidations

    Friend Function ObolusValidation(args As Arguments) As Boolean

        If String.IsNullOrWhiteSpace(args.BabDir) Then
            ShowError($"{GlobalStrings.TheFollowingParametersAreMissing}{vbCrLf}-babdir : {args.BabDir}", args.Silent)
            Return False
        End If

        If args.Buyr = 0 AndAlso args.ProcessType.Equals(ImpExpProcess.Export) Then
            ShowError($"{GlobalStrings.TheFollowingParametersAreMissing}{vbCrLf}-buyr : {args.Buyr}", args.Silent)
            Return False
        End If

        If args.MndNbr = 0 Then
            If String.IsNullOrWhiteSpace(args.RptDir) Then
                ShowError($"{GlobalStrings.TheFollowingParametersAreMissing}{vbCrLf}-rptdir : {args.RptDir}", args.Silent)
                Return False
            End If
        Else
            args.RptDir = ""
        End If
        Return True

    End Function

End Module
