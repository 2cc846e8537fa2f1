''' <summary>
''' The tax type of a booking line, held as its number. Parse reads the number from a line's VAT
''' code ("2" or " 2 "); ToString("D") gives it back. ignoreCase is taken as Enum.Parse takes it.
''' </summary>
Public Structure NTaxType
    Private _number As Integer

    Public Shared Function Parse(value As String, ignoreCase As Boolean) As NTaxType
        Return New NTaxType With {._number = Integer.Parse(value.Trim(), Globalization.CultureInfo.InvariantCulture)}
    End Function

    Public Overloads Function ToString(format As String) As String
        Return _number.ToString(format, Globalization.CultureInfo.InvariantCulture)
    End Function
End Structure
