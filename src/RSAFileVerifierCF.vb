Imports System
Imports System.Security.Cryptography
Imports System.IO
Imports System.Xml

''' <summary>
''' Checks that a file matches an RSA signature stored in a separate file, using a public key given
''' as XML. VerifyFileSignature hashes the target file with SHA1 through ComputeFileHash, reads the
''' whole signature file into memory, builds the key with LoadPublicKey and has the provider verify
''' the hash against the signature under the SHA1 object identifier. The methods are shared and keep
''' no state between calls.
''' </summary>
Public Class RSAFileVerifierCF

    'Loads a public only RSA key from an XML string.
    Public Shared Function LoadPublicKey(ByVal xmlString As String) As System.Security.Cryptography.RSACryptoServiceProvider
        Dim RSA As RSA = RSA.Create
        Dim rsaParams As New RSAParameters
        Dim doc As New XmlDocument
        doc.LoadXml(xmlString)

        ' Read in the modulus and exponent values.
        If (doc.ChildNodes.Count = 1) AndAlso _
           (doc.FirstChild.Name = "RSAKeyValue") Then

            ' Parameters are imported only when the single root RSAKeyValue holds exactly two
            ' children, Modulus then Exponent in that order; any other shape imports nothing and
            ' returns the object RSA.Create produced.
            If (doc.FirstChild.ChildNodes.Count = 2) Then
                If (doc.FirstChild.ChildNodes(0).Name = "Modulus") And _
                   (doc.FirstChild.ChildNodes(1).Name = "Exponent") Then

                    ' Both values are Base64 text, and malformed text makes FromBase64String throw
                    ' a FormatException.
                    rsaParams.Modulus = Convert.FromBase64String(doc.FirstChild.ChildNodes(0).InnerText)
                    rsaParams.Exponent = Convert.FromBase64String(doc.FirstChild.ChildNodes(1).InnerText)
                    RSA.ImportParameters(rsaParams)
                End If
            End If
        End If
        Return CType(RSA, System.Security.Cryptography.RSACryptoServiceProvider)
    End Function

    'Computes the SHA1 hash value for a file at a given path
    Public Shared Function ComputeFileHash(ByVal filePath As String) As Byte()
        Using SHA1 As SHA1 = SHA1.Create
            Using fs As FileStream = File.OpenRead(filePath)
                Return SHA1.ComputeHash(fs)
            End Using
        End Using
    End Function

    'Verifies a file with an RSA signature value.
    Public Shared Function VerifyFileSignature(ByVal filePath As String, ByVal signaturePath As String, ByVal publicKeyXml As String) As Boolean
        Dim bytearray() As Byte
        ' A missing data file or signature file yields False rather than an exception.
        If File.Exists(filePath) = False OrElse File.Exists(signaturePath) = False Then
            Return False
        End If

        Dim hash() As Byte = ComputeFileHash(filePath)

        Dim SigFile As FileStream = New FileStream(signaturePath, FileMode.Open)
        ' ReDim takes the upper bound, so a 128-byte signature gives indices 0 to 127, exactly the
        ' file's size.
        ReDim bytearray(SigFile.Length - 1)
        SigFile.Read(bytearray, 0, SigFile.Length)
        SigFile.Close()

        Using rsaFormatter As RSACryptoServiceProvider = RSAFileVerifierCF.LoadPublicKey(publicKeyXml)
            ' MapNameToOID turns the name into the SHA1 object identifier, which has to match the
            ' algorithm ComputeFileHash used.
            Return rsaFormatter.VerifyHash(hash, CryptoConfig.MapNameToOID("SHA1"), bytearray)
        End Using
    End Function

End Class
