Imports System.Security.Cryptography
Imports System.Text

Namespace Global.SOLROTIA.FrameWork.Common
''' <summary>
''' The maker's licence for one application on one computer. A serial number is valid only as the
''' maker's signature (RSA, SHA-256) of the application id and the computer key. Only the maker's
''' public key is held here, so no serial number can be made from this code.
''' </summary>
Public Class License
    Private Const MakerPublicKey As String = "<RSAKeyValue><Modulus>spuHqwgW7fBj61Jx/5yaw/IcenyhYQICsxkLyV/6Apxah3jOdSD6+4DnS/z2IC2vxpBwxpb8SKUABkmiLUjMNv81bRjSn1FKgiRlwHaCihbnQQ8tx2bFnMwXChaPytwll4wDXfvMJ7+OTCzFZBl2z8Q4HHkR2OXHVve23SVgYkkw88wBPNptrob2jn06ackghhO6OZYiYpMl3M8e2WQ9FZmTCvMBwCGkuSZtxuTnUJ6THrAa7vPg+uD4TXC0Sxh/KUaGKuQT4JCQcWiv5iORNU+v6DPLpPHiq4+kHyZ7aYu5fM5/cQSDPYy69W1LAnC3ytz9pOtrFFq+NWfd0oY2aQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    Private ReadOnly _applicationId As String
    Private ReadOnly _key1 As String

    Public Sub New(applicationId As String, key1 As String, sn As String)
        _applicationId = If(applicationId, "")
        _key1 = If(key1, "")
        Me.Sn = If(sn, "")
    End Sub

    Public ReadOnly Property ApplicationId As String
        Get
            Return _applicationId
        End Get
    End Property

    Public ReadOnly Property Key1 As String
        Get
            Return _key1
        End Get
    End Property

    ''' <summary>The serial number; set by the registration screen only when it is valid.</summary>
    Public Property Sn As String

    Public ReadOnly Property IsValid As Boolean
        Get
            Return IsValidSerial(Sn)
        End Get
    End Property

    Public Function IsValidSerial(serial As String) As Boolean
        If String.IsNullOrWhiteSpace(serial) Then Return False
        Try
            Dim signature = Convert.FromBase64String(serial.Trim())
            Using rsa As New RSACryptoServiceProvider()
                rsa.FromXmlString(MakerPublicKey)
                Return rsa.VerifyData(Encoding.UTF8.GetBytes(_applicationId & "|" & _key1), "SHA256", signature)
            End Using
        Catch ex As FormatException
            Return False
        Catch ex As CryptographicException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The key of this computer (from its name, user domain and processor count), in groups of four
    ''' characters ("1A2B-3C4D-...") when grouped is True.
    ''' </summary>
    Public Shared Function GetKey1ForComputer(grouped As Boolean) As String
        Dim source = Environment.MachineName & "|" & Environment.UserDomainName & "|" & Environment.ProcessorCount
        Dim hash As Byte()
        Using sha As SHA256 = SHA256.Create()
            hash = sha.ComputeHash(Encoding.UTF8.GetBytes(source))
        End Using
        Dim key = BitConverter.ToString(hash, 0, 8).Replace("-", "")
        If Not grouped Then Return key
        Return String.Join("-", Enumerable.Range(0, key.Length \ 4).Select(Function(i) key.Substring(i * 4, 4)))
    End Function
End Class
End Namespace
