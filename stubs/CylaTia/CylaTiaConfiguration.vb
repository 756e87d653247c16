' Stand-in for the mail server's folders (CylaTia): all of them beside the running program.
Imports System.IO

Namespace CylaTia

  Public Class CylaTiaConfiguration

    Private Shared ReadOnly Property Root As String
      Get
        Return AppDomain.CurrentDomain.BaseDirectory
      End Get
    End Property

    Public Shared ReadOnly Property ConfigurationDirectory As DirectoryInfo
      Get
        Return New DirectoryInfo(Path.Combine(Root, "Config"))
      End Get
    End Property

    Public Shared ReadOnly Property PostofficesDirectory As DirectoryInfo
      Get
        Return New DirectoryInfo(Path.Combine(Root, "Postoffices"))
      End Get
    End Property

    Public Shared ReadOnly Property LoggingDirectory As DirectoryInfo
      Get
        Return New DirectoryInfo(Path.Combine(Root, "Logging"))
      End Get
    End Property

    Public Shared Function GetMailboxDirectory(PostofficeName As String, MailboxName As String) As DirectoryInfo
      Return New DirectoryInfo(Path.Combine(PostofficesDirectory.FullName, PostofficeName, "MAILROOT", MailboxName))
    End Function

  End Class

End Namespace
