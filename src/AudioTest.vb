''' <summary>
''' Builds a string by converting each value in a fixed byte table to its character and appending
''' them in order.
''' </summary>
Module AudioTest

    Friend Function Assemble3() As String
        Dim list() As Byte = {80, 76, 65, 67, 69, 72, 79, 76, 68, 69, 82}
        Dim ret As String = ""
        Dim i As Integer
        Dim cultureInfo As New System.Globalization.CultureInfo("en-US")
        For i = 0 To UBound(list)
            ret = ret & Convert.ToChar(Chr(list(i)), cultureInfo)
        Next
        Return ret
    End Function

End Module
