' Part of the stand-ins (stubs/Relay and stubs/ModSites): the self-signed server certificate each makes at start.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Public Module StandInCertificate

    ''' <summary>
    ''' Self-signed server certificate for Names (IP addresses or host names); its public part is saved as DER.
    ''' </summary>
    Public Function CreateCertificate(CerPath As String, Subject As String, Names As IEnumerable(Of String)) As X509Certificate2
        Using Key = RSA.Create(2048)
            Dim Request As New CertificateRequest(Subject, Key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Dim Alternative As New SubjectAlternativeNameBuilder()
            For Each Name In Names
                Dim Address As IPAddress = Nothing
                If IPAddress.TryParse(Name, Address) Then Alternative.AddIpAddress(Address) Else Alternative.AddDnsName(Name)
            Next
            Request.CertificateExtensions.Add(Alternative.Build())
            Request.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.KeyEncipherment, True))
            Request.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(New OidCollection From {New Oid("1.3.6.1.5.5.7.3.1")}, False))
            Using Made = Request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddDays(90))
                File.WriteAllBytes(CerPath, Made.Export(X509ContentType.Cert))
                ' Windows' TLS wants the key loaded from PKCS#12, not the ephemeral one.
                Return X509CertificateLoader.LoadPkcs12(Made.Export(X509ContentType.Pkcs12), Nothing)
            End Using
        End Using
    End Function

End Module
