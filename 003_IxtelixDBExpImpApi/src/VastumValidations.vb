''' <summary>
''' Clears BabDir and Buyr, then requires RptDir when MndNbr is 0 and clears RptDir when it is not.
''' A missing RptDir shows an error, with Silent passed on, and returns False.
''' </summary>
Friend Module VastumValidations

    Friend Function VastumValidation(args As Arguments) As Boolean

        If Not String.IsNullOrWhiteSpace(args.BabDir) Then args.BabDir = ""
        If Not args.Buyr = 0 Then args.Buyr = 0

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
