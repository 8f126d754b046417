' Tracks whether the online request connection is currently known to be down,
' so that an outage is announced once rather than on every retry.
Friend NotInheritable Class OnlineConnectionAlertState
    Private Offline As Boolean

    Public ReadOnly Property IsOffline As Boolean
        Get
            Return Offline
        End Get
    End Property

    ''' <summary>
    ''' Re-arms the alert so the next failure is announced again.
    ''' </summary>
    Public Sub Connected()
        Offline = False
    End Sub

    ' Returns True only for the first failure after a known connection.
    Public Function Failed() As Boolean
        ' Further failures while already offline stay silent.
        If Offline Then Return False
        Offline = True
        Return True
    End Function
End Class
