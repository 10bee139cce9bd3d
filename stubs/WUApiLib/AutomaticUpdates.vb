' Stand-in for the Windows Update Agent's WUApiLib: only the members Form1 calls.
' It changes nothing on the machine; it reports on standard output what it is told.
Namespace WUApiLib

    Public Enum AutomaticUpdatesNotificationLevel
        aunlNotifyBeforeInstallation = 3
    End Enum

    Public Class AutomaticUpdates
        Private ReadOnly autoSettings As New AutomaticUpdatesSettings

        Public ReadOnly Property Settings() As AutomaticUpdatesSettings
            Get
                Return autoSettings
            End Get
        End Property

        Public Sub EnableService()
            System.Console.WriteLine("WUApiLib EnableService")
        End Sub
    End Class

    Public Class AutomaticUpdatesSettings
        Public Property NotificationLevel As AutomaticUpdatesNotificationLevel

        Public Sub Save()
            System.Console.WriteLine("WUApiLib Settings.Save NotificationLevel=" & NotificationLevel.ToString())
        End Sub
    End Class
End Namespace
