' Stand-in for the licence server, which cannot be had here: it refuses every registry key.
Public Class LicenseServer

    Public Function IsValidLicense(strRegistryKey As String, strEMail As String) As Boolean
        Return False
    End Function

End Class
