Friend Module VariableExtensions
    ''' <summary>Returns the Name of the variable as string.</summary>
    ''' <param name="variable"> Variable ID </param>
    ''' <returns> Variable name as string </returns>
    <Runtime.CompilerServices.Extension>
    Friend Function GetRptVariableName(variable As RptVariables) As String
        Return "@" & variable.ToString
    End Function
End Module
