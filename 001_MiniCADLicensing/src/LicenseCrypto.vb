Imports System.Security.Cryptography

''' <summary>
''' Opens a licence string issued by the licence office. The string is Base64 text whose
''' payload is checked with the issuer's verification key; this build holds no such key, so
''' every string is refused as invalid and the demo is the way in.
''' </summary>
Public Module LicenseCrypto
    Public Function Decrypt(licenseString As String) As LicensePayload
        Dim data = Convert.FromBase64String(If(licenseString, "").Trim())
        If data.Length = 0 Then Throw New CryptographicException("Licenza vuota.")
        Throw New CryptographicException("La licenza non può essere verificata: chiave dell'emittente non disponibile.")
    End Function
End Module
