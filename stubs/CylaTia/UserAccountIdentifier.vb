' Stand-in for the mail server's account identifier (CylaTia.Core).
Namespace CylaTia.Core

  Public Class UserAccountIdentifier

    Public ReadOnly Property Username As String
    Public ReadOnly Property PostofficeName As String

    Public Sub New(Username As String, PostofficeName As String)
      Me.Username = Username
      Me.PostofficeName = PostofficeName
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format("{0}@{1}", Username, PostofficeName)
    End Function

  End Class

End Namespace
