''' <summary>
''' Holds one mailbox's last verification and last update times, keyed by its account identifier.
''' </summary>
Public Class VerificationState

    Public ReadOnly Property MailboxId As Core.UserAccountIdentifier

    Public Property LastVerificationTime As DateTime
    Public Property LastUpdateTime As DateTime

    Public Sub New(ByVal Mailbox As Core.UserAccountIdentifier)
        Me.MailboxId = Mailbox
    End Sub

End Class
