''' <summary>
''' Declares a class with no members and no behaviour of its own.
''' </summary>
Friend Class ReadNameOfTable

End Class
