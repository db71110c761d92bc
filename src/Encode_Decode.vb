Module Encode_Decode

    ' Passwords are stored base64 encoded in the registry
    Public Function base64Decode(ByVal sData As String) As String
        Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(sData))
    End Function

End Module
