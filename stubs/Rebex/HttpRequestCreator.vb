' Stand-in for the paid Rebex HTTPS library (Rebex.Net): HttpRequestCreator and TlsVersion, as
' 001's CoWoServer calls them. Register hands the settings on to System.Net, whose own HTTPS
' (HttpWebRequest) then serves the requests.
Imports System.Net

Namespace Rebex.Net

    <Flags()>
    Public Enum TlsVersion
        TLS10 = 2
        TLS11 = 4
        TLS12 = 8
    End Enum

    Public Class TlsSettings
        Public Property SslAllowedVersions As TlsVersion = TlsVersion.TLS10 Or TlsVersion.TLS11 Or TlsVersion.TLS12
        Public Property SslAcceptAllCertificates As Boolean
    End Class

    Public Class HttpRequestCreator
        Private ReadOnly m_settings As New TlsSettings

        Public ReadOnly Property Settings As TlsSettings
            Get
                Return m_settings
            End Get
        End Property

        ''' <summary>
        ''' Makes every later https request of the process use the allowed TLS versions; the
        ''' system's certificate check stays unless all certificates are accepted.
        ''' </summary>
        Public Sub Register()
            Dim p As SecurityProtocolType = 0
            If (m_settings.SslAllowedVersions And TlsVersion.TLS10) <> 0 Then p = p Or SecurityProtocolType.Tls
            If (m_settings.SslAllowedVersions And TlsVersion.TLS11) <> 0 Then p = p Or SecurityProtocolType.Tls11
            If (m_settings.SslAllowedVersions And TlsVersion.TLS12) <> 0 Then p = p Or SecurityProtocolType.Tls12
            If p <> 0 Then ServicePointManager.SecurityProtocol = p
            If m_settings.SslAcceptAllCertificates Then
                ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, e) True
            End If
        End Sub
    End Class

End Namespace
