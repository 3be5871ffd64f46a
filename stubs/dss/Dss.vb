' Stand-in for the EU DSS signing library, which is not served: only the members the e-invoicing
' class (011) calls. It really signs: an enveloping CAdES-BES (CMS SignedData) with SHA-256 over
' RSA, built with BouncyCastle from the certificate and private key the token holds.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.Cms
Imports Org.BouncyCastle.Asn1.Ess
Imports Org.BouncyCastle.Asn1.Nist
Imports PkcsObjectIdentifiers = Org.BouncyCastle.Asn1.Pkcs.PkcsObjectIdentifiers
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Security

Namespace EU.Europa.EC.Markt.Dss

    Public Class DigestAlgorithm
        Public Shared ReadOnly SHA256 As New DigestAlgorithm("SHA-256", NistObjectIdentifiers.IdSha256.Id)
        Public ReadOnly Name As String
        Public ReadOnly Oid As String
        Private Sub New(Name As String, Oid As String)
            Me.Name = Name
            Me.Oid = Oid
        End Sub
    End Class

    Public Class SignatureAlgorithm
        Public Shared ReadOnly RSA As New SignatureAlgorithm("RSA")
        Public ReadOnly Name As String
        Private Sub New(Name As String)
            Me.Name = Name
        End Sub
    End Class

End Namespace

Namespace EU.Europa.EC.Markt.Dss.Signature

    Public Enum SignatureFormat
        CAdES_BES
    End Enum

    Public Enum SignaturePackaging
        ENVELOPING
    End Enum

    Public Class SignatureParameters
        Public Property SignatureAlgorithm As SignatureAlgorithm
        Public Property SignatureFormat As SignatureFormat
        Public Property DigestAlgorithm As DigestAlgorithm
        Public Property SignaturePackaging As SignaturePackaging
        Public Property SigningCertificate As Org.BouncyCastle.X509.X509Certificate
        Public Property SigningDate As DateTime
    End Class

    Public Interface Document
        Function OpenStream() As Stream
    End Interface

    Public Class FileDocument
        Implements Document
        Private ReadOnly m_Path As String
        Public Sub New(Path As String)
            m_Path = Path
        End Sub
        Public Function OpenStream() As Stream Implements Document.OpenStream
            Return File.OpenRead(m_Path)
        End Function
    End Class

    Public Class InMemoryDocument
        Implements Document
        Private ReadOnly m_Bytes As Byte()
        Public Sub New(Bytes As Byte())
            m_Bytes = Bytes
        End Sub
        Public Function OpenStream() As Stream Implements Document.OpenStream
            Return New MemoryStream(m_Bytes, False)
        End Function
    End Class

End Namespace

Namespace EU.Europa.EC.Markt.Dss.Signature.Cades

    Public Class CAdESService

        Private Shared Function ReadAll(Doc As Document) As Byte()
            Using Source As Stream = Doc.OpenStream(), Buffer As New MemoryStream()
                Source.CopyTo(Buffer)
                Return Buffer.ToArray()
            End Using
        End Function

        ''' <summary>The DER-encoded signed attributes: what the token signs.</summary>
        Private Shared Function SignedAttributes(Doc As Document, Param As SignatureParameters) As Asn1Set
            Dim Content As Byte() = ReadAll(Doc)
            Dim Digest As Byte() = DigestUtilities.CalculateDigest(Param.DigestAlgorithm.Oid, Content)
            Dim CertHash As Byte() = DigestUtilities.CalculateDigest(Param.DigestAlgorithm.Oid, Param.SigningCertificate.GetEncoded())
            Dim CertId As New EssCertIDv2(CertHash)
            Dim Attributes As New Asn1EncodableVector()
            Attributes.Add(New Org.BouncyCastle.Asn1.Cms.Attribute(CmsAttributes.ContentType, New DerSet(PkcsObjectIdentifiers.Data)))
            Attributes.Add(New Org.BouncyCastle.Asn1.Cms.Attribute(CmsAttributes.SigningTime, New DerSet(New Org.BouncyCastle.Asn1.Cms.Time(Param.SigningDate))))
            Attributes.Add(New Org.BouncyCastle.Asn1.Cms.Attribute(CmsAttributes.MessageDigest, New DerSet(New DerOctetString(Digest))))
            Attributes.Add(New Org.BouncyCastle.Asn1.Cms.Attribute(PkcsObjectIdentifiers.IdAASigningCertificateV2, New DerSet(New SigningCertificateV2(New EssCertIDv2() {CertId}))))
            Return New DerSet(Attributes)
        End Function

        Public Function ToBeSigned(Doc As Document, Param As SignatureParameters) As Stream
            Return New MemoryStream(SignedAttributes(Doc, Param).GetEncoded(Asn1Encodable.Der))
        End Function

        ''' <summary>Builds the enveloping CMS SignedData around the document with the given signature value.</summary>
        Public Function SignDocument(Doc As Document, Param As SignatureParameters, SignatureValue As Byte()) As Document
            ' SignatureFormat, SignaturePackaging and SignatureAlgorithm of the parameters are
            ' never read, so the result is always an enveloping CMS SignedData with an RSA signer,
            ' while DSS builds whatever form the parameters ask for.
            Dim Cert As Org.BouncyCastle.X509.X509Certificate = Param.SigningCertificate
            Dim DigestAlg As New AlgorithmIdentifier(New DerObjectIdentifier(Param.DigestAlgorithm.Oid), DerNull.Instance)
            Dim Sid As New SignerIdentifier(New IssuerAndSerialNumber(Cert.IssuerDN, Cert.SerialNumber))
            Dim Signer As New SignerInfo(Sid, DigestAlg, SignedAttributes(Doc, Param),
                                         New AlgorithmIdentifier(PkcsObjectIdentifiers.RsaEncryption, DerNull.Instance),
                                         New DerOctetString(SignatureValue), Nothing)
            Dim Content As New ContentInfo(CmsObjectIdentifiers.Data, New BerOctetString(ReadAll(Doc)))
            Dim Certificates As New DerSet(X509CertificateStructure.GetInstance(Asn1Object.FromByteArray(Cert.GetEncoded())))
            Dim Signed As New SignedData(New DerSet(DigestAlg), Content, Certificates, Nothing, New DerSet(Signer))
            Dim Envelope As New ContentInfo(CmsObjectIdentifiers.SignedData, Signed)
            Return New InMemoryDocument(Envelope.GetEncoded(Asn1Encodable.Der))
        End Function
    End Class

End Namespace

Namespace EU.Europa.EC.Markt.Dss.Signature.Token

    Public Class KSPrivateKeyEntry
        Public ReadOnly Property Certificate As X509Certificate2
        Public Sub New(Certificate As X509Certificate2)
            Me.Certificate = Certificate
        End Sub
    End Class

    ''' <summary>A signing token over a certificate with its private key (from the store or a key file).</summary>
    Public Class MSCAPISignatureToken
        Public Property Cert As X509Certificate2

        ''' <summary>
        ''' Returns a single entry built from Cert, whereas the DSS MSCAPI token lists the keys it
        ''' finds in the Windows certificate store.
        ''' </summary>
        Public Function GetKeys() As List(Of KSPrivateKeyEntry)
            Return New List(Of KSPrivateKeyEntry) From {New KSPrivateKeyEntry(Cert)}
        End Function

        ''' <summary>Signs the bytes with the key's RSA private key, PKCS#1 v1.5 over the digest.</summary>
        Public Function Sign(ToBeSigned As Stream, Digest As DigestAlgorithm, Key As KSPrivateKeyEntry) As Byte()
            Dim Data As Byte()
            Using Buffer As New MemoryStream()
                ToBeSigned.CopyTo(Buffer)
                Data = Buffer.ToArray()
            End Using
            Dim Rsa As System.Security.Cryptography.RSA = Key.Certificate.GetRSAPrivateKey()
            Dim PrivateKey = DotNetUtilities.GetRsaKeyPair(Rsa.ExportParameters(True)).Private
            ' Only RSA is supported: the algorithm name comes from the digest name plus withRSA,
            ' so SHA-256 gives SHA256withRSA, and any other signature algorithm the caller intends
            ' is ignored.
            Dim Signer = SignerUtilities.GetSigner(Digest.Name.Replace("-", "") & "withRSA")
            Signer.Init(True, PrivateKey)
            Signer.BlockUpdate(Data, 0, Data.Length)
            Return Signer.GenerateSignature()
        End Function
    End Class

End Namespace
