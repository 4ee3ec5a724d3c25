Imports System.Security.Cryptography
Public Module VeriMaps
    ''' <summary>
    ''' Verifies a PKCS #1 v1.5 RSA signature over a SHA-512 digest; Hash must be the 64-byte
    ''' digest, such as Sha512 returns, not the raw data.
    ''' </summary>
    Public Function CheckSignature(SignedHash As Byte(), Hash As Byte(), Cert As RSAParameters) As Boolean
        Dim Rsa As New RSACryptoServiceProvider
        Rsa.ImportParameters(Cert)


        Dim deformatter As New RSAPKCS1SignatureDeformatter(Rsa)
        deformatter.SetHashAlgorithm("SHA512")

        Return deformatter.VerifySignature(Hash, SignedHash)
    End Function

    ''' <summary>
    ''' Signing needs the private key fields in Cert, as VeriMapsCertificate.FromFile exports them.
    ''' </summary>
    Public Function SignHash(Hash() As Byte, Cert As RSAParameters) As Byte()
        Dim Rsa As New RSACryptoServiceProvider
        Rsa.ImportParameters(Cert)

        Dim formatter As New RSAPKCS1SignatureFormatter(Rsa)
        formatter.SetHashAlgorithm("SHA512")

        Return formatter.CreateSignature(Hash)
    End Function

    Public Function Sha512(Data() As Byte) As Byte()
        Dim Hasher As New SHA512Managed

        Return Hasher.ComputeHash(Data)
    End Function
End Module

Public Class VeriMapsCertificate
    Public Name As String

    Public RSA As RSAParameters

    ''' <summary>
    ''' Reads the certificate name from the first line and an RSA key in .NET XML form from the rest
    ''' of the file. ExportParameters(True) includes the private parameters, so the XML must contain
    ''' a private key.
    ''' </summary>
    Public Shared Function FromFile(Path As String) As VeriMapsCertificate
        Dim NewCert As New VeriMapsCertificate

        Dim Strm As New IO.StreamReader(Path)

        NewCert.Name = Strm.ReadLine()

        Dim RSACSP As Security.Cryptography.RSA = Security.Cryptography.RSA.Create

        RSACSP.FromXmlString(Strm.ReadToEnd)

        Strm.Close()

        NewCert.RSA = RSACSP.ExportParameters(True)

        Return NewCert
    End Function
End Class
