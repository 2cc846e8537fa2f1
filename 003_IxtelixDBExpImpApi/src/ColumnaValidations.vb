' Adjusts the arguments for this flavour: -rptdir is required when MndNbr is 0 and cleared
' otherwise, and any -babdir or -buyr value is reported as unnecessary and dropped.
Option Strict On
Option Explicit On

Imports Ixtelix.Tasks
Imports Ixtelix.Tasks.LogUtils

Friend Module ColumnaValidations

	Friend Function ColumnaValidation(args As Arguments) As Boolean
		'Columna die Verzeichnisse liefern
		If args.MndNbr = 0 Then
			If String.IsNullOrWhiteSpace(args.RptDir) Then
				ShowError($"{GlobalStrings.TheFollowingParametersAreMissing}{vbCrLf}-rptdir : {args.RptDir}", args.Silent)
				Return False
			End If
		Else
			args.RptDir = ""
		End If
		If Not String.IsNullOrWhiteSpace(args.BabDir) Then
			ShowInformation($"{GlobalStrings.ParametersIsNotNecessary}{vbCrLf}-babdir:{args.BabDir}{vbCrLf}", args.Silent)
			args.BabDir = ""
		End If
		If args.Buyr <> 0 Then
			ShowInformation($"{GlobalStrings.ParametersIsNotNecessary}{vbCrLf}-buyr:{args.Buyr}{vbCrLf}", args.Silent)
			args.Buyr = 0
		End If

		' False is returned only for a missing -rptdir. The dropped switches just inform the user.
		Return True
	End Function

End Module
