''' <summary>
''' Holds the built-in server signing key as a key ID and its PEM public key, the same shape as the
''' client's trusted key map. It also has a desktop flag that always returns True, and the class
''' cannot be instantiated.
''' </summary>
Friend NotInheritable Class CommercialOnlineV4Configuration
    Friend Const TrustedServerKeyID As String = "kp-live-2026-01"
    Friend Const TrustedServerPublicKeyPem As String =
        "-----BEGIN PUBLIC KEY-----" & ControlChars.Lf &
        "MFkwEwYHKoZIzj0CAQYIKoZIzj0DAQcDQgAEcfv/aU7YMYYUD5i0lePOAz1f6L/x" & ControlChars.Lf &
        "Eeu5z2s14KiEpo1zyXAx1tpdMl77B4YclQQ4XhDAasH8tqw/hyt6UdwnJQ==" & ControlChars.Lf &
        "-----END PUBLIC KEY-----"

    Private Sub New()
    End Sub

    Friend Shared ReadOnly Property IsDesktopEnabled As Boolean
        Get
            Return True
        End Get
    End Property
End Class
