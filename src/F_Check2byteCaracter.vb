''' <summary>
''' Any character taking more than one byte in code page 932 returns True; otherwise falls through
''' to False.
''' </summary>
Module F_Check2byteCaracter

    Public Function Check2byteContainsInString(ByVal strString As String) As Boolean
        Dim enmEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(932)
        If strString.Length <> enmEncoding.GetByteCount(strString) Then
            Return True
        End If
    End Function

End Module
