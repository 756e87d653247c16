Imports CylaTia.MailboxSearching

''' <summary>
''' With no argument, runs the indexing service until Enter is pressed.
''' With "search postoffice mailbox text", prints the matches as JSON.
''' </summary>
Module Program

  Sub Main(args As String())
    If args.Length = 4 AndAlso args(0) = "search" Then
      Console.WriteLine(New MailboxSearch().SearchMailbox_JSON(args(1), args(2), String.Join(vbTab, "Subject", "Body", "From", "To", "AttachmentNames"),
                                                               args(3), 1000, "Relevance"))
    ElseIf args.Length = 0 Then
      IndexingManager.InitialiseLogging()
      Dim Manager As New IndexingManager
      Manager.StartProcessing()
      Console.WriteLine("Indexing service running; press Enter to stop.")
      Console.ReadLine()
      Manager.StopProcessing()
    Else
      Console.WriteLine("Usage: Example.exe [search <postoffice> <mailbox> <text>]")
    End If
  End Sub

End Module
