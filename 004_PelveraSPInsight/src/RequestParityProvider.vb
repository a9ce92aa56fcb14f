' Builds a request parity text by AES-encrypting one fixed connection string, using the class's
' constant key, salt, iteration count, initialization vector and key size.
Imports Pelvera.Windows.Application.Text

''' <summary>
''' Handles SPInsight service access
''' </summary>
Public Class RequestParityProvider

    ''' <summary>
    ''' Used only as the plaintext for GetRequestParity, and never returned unencrypted.
    ''' </summary>
    Const ObjectModelConnectionString = "cn=Remoting,cn=ObjectModel,ou=ROM,O=Pelvera Software Systems,rt=RPC,rt=SOAP,rp=ManageRequest"
    Const eKey = "<encryption-key>"
    Const eSaltValue = "<salt-value>"
    Private Const ePasswordIterations As Short = 367
    Const eInitVector = "2!@3^#$s@%^&m*ab"
    Const eKeySize As Short = 256

    ''' <summary>
    ''' Gets request parity header
    ''' </summary>
    ''' <returns>Parity text</returns>
    Public Shared Function GetRequestParity() As String
        Return Cryptographer.AesEncrypt(ObjectModelConnectionString, eKey, eSaltValue, ePasswordIterations, eInitVector, eKeySize)
    End Function

End Class
