' Stand-in for Rebex.Net.TlsSocket (Rebex.Networking.dll, a paid TLS library). 002 names the type only,
' as the field StateObjectSelterix.tlsSocket, and calls none of its members, so the type has none.
Namespace Rebex.Net

    Public Class TlsSocket
    End Class

End Namespace
