' Stand-in for the program's hidden string table, which is not part of this source. It decodes
' nothing and answers an empty string for every number.
Namespace Resources2
Public Class StringTable
    Public Shared Function UjdQch7JJp(number As Integer) As String
        Return String.Empty
    End Function
End Class
End Namespace
