Imports System.Security.Cryptography

Friend NotInheritable Class ACode
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only when actCode, read as Base64, is a PKCS#1 v1.5 RSA signature over the
    ''' SHA-1 hash of regCode's bytes, checked against the embedded public key. Bad Base64, a key
    ''' error or a Nothing argument lands in an empty catch and ends as False.
    ''' </summary>
    Friend Overloads Shared Function Verify(regCode As String, actCode As String) As Boolean
        Try
            Const publicKey As String = "<RSAKeyValue><Modulus>7o6uruuK/iBp1yv4PqXM6TgC6BwThrvW6mWrS73xcK4hmtRQiaKIPSyfDXc4blALHIyWivWSaLhfpxKLz281WJQpR0PJPZjEzOO0F8QHNhiHIo4te89Qi5egYowl5Y9rErKq/j28WBkjDw2VYt2s+mPYEI/tgN9NdpVyKZ9G1R8=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
            ' ASCII encoding turns each non-ASCII character into '?', so the signature has to
            ' match those replaced bytes.
            Dim data As Byte() = Text.Encoding.ASCII.GetBytes(regCode)
            Dim hashBytes As Byte()
            Using csp As New SHA1CryptoServiceProvider()
                hashBytes = csp.ComputeHash(data)
            End Using
            Using rsa As New RSACryptoServiceProvider()
                rsa.FromXmlString(publicKey)
                Dim rsaDeformatter As New RSAPKCS1SignatureDeformatter(rsa)
                rsaDeformatter.SetHashAlgorithm("SHA1")
                Dim signature As Byte() = Convert.FromBase64String(actCode)
                Return rsaDeformatter.VerifySignature(hashBytes, signature)
            End Using
        Catch e1 As CryptographicException
        Catch e2 As ArgumentException
        Catch e3 As FormatException
        End Try
        Return False
    End Function
End Class
