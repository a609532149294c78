Imports rentelin.easyjob.WebApi.RemoteApp.Desktop.Encryption

Friend NotInheritable Class CryptoHelper
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Each call builds a new crypter from fixed dash-separated hex strings in the format
    ''' HexStringToBytes parses, 32 byte groups for the key and 16 for the IV, so each caller owns
    ''' its own instance and transforms and must dispose it.
    ''' </summary>
    Friend Shared Function GetCrypter() As RijndaelCrypto
        Dim key As String = "00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00"
        Dim iv As String = "00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00"

        Return New RijndaelCrypto(key, iv)
    End Function

    ''' <summary>
    ''' Creates and disposes a crypter per call, so no cached transform is shared between calls;
    ''' Nothing or empty input returns "" from RijndaelCrypto.Decrypt.
    ''' </summary>
    Friend Shared Function DecryptString(cryptedstring As String) As String
        Using rc As RijndaelCrypto = CryptoHelper.GetCrypter()
            Return rc.Decrypt(cryptedstring)
        End Using
    End Function

    ''' <summary>
    ''' Same per-call lifetime as DecryptString; the result is dash-separated hex that DecryptString
    ''' accepts back.
    ''' </summary>
    Friend Shared Function EncryptString(uncryptedstring As String) As String
        Using rc As RijndaelCrypto = CryptoHelper.GetCrypter()
            Return rc.Encrypt(uncryptedstring)
        End Using
    End Function

End Class
