Imports System.IO
Imports CylaTia
Imports CylaTia.MailboxSearching
Imports Xunit

''' <summary>
''' The indexing service, started as its program starts it.
''' </summary>
Public Class ServiceTests
  Implements IDisposable

  ''' <summary>
  ''' Each test gets its own class instance, so each test starts its own manager and Dispose stops
  ''' it.
  ''' </summary>
  Private ReadOnly Manager As New IndexingManager

  ''' <summary>
  ''' SetSetting records the name it writes, so Dispose removes this value again through
  ''' ClearSettings.
  ''' </summary>
  Public Sub New()
    ' Earlier runs may have updated these mailboxes a moment ago.
    TestMail.SetSetting("Update Frequency", 0)
  End Sub

  ''' <summary>
  ''' The Initialisation flag picks which of the two request directories the file belongs to;
  ''' Dispose clears both.
  ''' </summary>
  Private Shared Function RequestFile(Postoffice As String, Mailbox As String, Initialisation As Boolean) As String
    Return MailboxSearch.GetIndexingRequestFile(Postoffice, Mailbox, Initialisation).FullName
  End Function

  <Fact>
  Public Sub RequestLeavesFileInRequestsDirectory()
    MailboxSearch.RequestIndexingServiceUpdate("company", "alice", False)
    Dim Expected As String = Path.Combine(CylaTiaConfiguration.ConfigurationDirectory.FullName, "MailboxSearchIndexing", "UpdateRequests", "alice@company.upd")
    Assert.Equal(Expected, RequestFile("company", "alice", False))
    Assert.True(File.Exists(Expected))
  End Sub

  <Fact>
  Public Sub ServiceIndexesRequestedMailboxAndDeletesRequest()
    MailboxSearch.DeleteSearchIndex("company", "alice")
    ' With the index deleted first, the initialisation request makes the service build the index
    ' from nothing; the test passes once searching finds one "zeppelin" hit and the request file
    ' is gone.
    MailboxSearch.RequestIndexingServiceUpdate("company", "alice", True)
    Manager.StartProcessing()
    TestMail.WaitUntil(Function() MailboxSearch.MailboxIsIndexedForSearching("company", "alice") AndAlso
                                  MailboxSearch.SearchMailbox("company", "alice", "Body", "zeppelin").Count = 1)
    Assert.False(File.Exists(RequestFile("company", "alice", True)))
  End Sub

  <Fact>
  Public Sub SecondRequestWaitsWhileMailboxIsIndexed()
    TestMail.NewMailbox("busy", 20)
    ' The throttle slows the service's pass over the 20 messages, so the second request arrives
    ' while the first is still being worked.
    TestMail.SetSetting("Throttle Delay", 300)
    MailboxSearch.RequestIndexingServiceUpdate(TestMail.Postoffice, "busy", True)
    Manager.StartProcessing()
    ' The initialisation request file disappearing shows the service has taken it up.
    TestMail.WaitUntil(Function() Not File.Exists(RequestFile(TestMail.Postoffice, "busy", True)))
    MailboxSearch.RequestIndexingServiceUpdate(TestMail.Postoffice, "busy", False)
    Threading.Thread.Sleep(5000)
    ' Five seconds later the second request is still on disk, so it was not consumed while the
    ' mailbox was busy.
    Assert.True(File.Exists(RequestFile(TestMail.Postoffice, "busy", False)))
  End Sub

  <Theory>
  <InlineData(1000, True)>
  <InlineData(0, False)>
  Public Sub StopDuringUpdateSavesUnreachedItems(CancelledItemsLimit As Integer, RecordsExpected As Boolean)
    TestMail.NewMailbox("cancel", 20)
    MailboxSearch.UpdateSearchIndex(TestMail.Postoffice, "cancel", IndexingOptions.None)
    ' Twenty Update records, such as Item, Update, \Inbox, 1.MAI joined by tabs.
    TestMail.WriteUpdates("cancel", Enumerable.Range(1, 20).Select(Function(N) TestMail.Record("Item", "Update", N & ".MAI")).ToArray())
    TestMail.SetSetting("Throttle Delay", 200)
    TestMail.SetSetting("Cancelled Items Limit", CancelledItemsLimit)
    MailboxSearch.RequestIndexingServiceUpdate(TestMail.Postoffice, "cancel", False)
    Dim UpdatesFile As String = MailboxSearch.GetUpdatesFile(TestMail.Postoffice, "cancel").FullName
    Manager.StartProcessing()
    ' The updates file vanishes once the service takes it; the one-second sleep lets the throttled
    ' run get partway before it is stopped.
    TestMail.WaitUntil(Function() Not File.Exists(UpdatesFile))
    Threading.Thread.Sleep(1000)
    Manager.StopProcessing()

    ' The request survives the stop, so the mailbox is taken up again later.
    Assert.True(File.Exists(RequestFile(TestMail.Postoffice, "cancel", False)))
    Assert.Equal(Not RecordsExpected, MailboxSearch.ReindexRequired(TestMail.Postoffice, "cancel"))
    Assert.Equal(RecordsExpected, File.Exists(UpdatesFile))
    If RecordsExpected Then
      Dim Records As String() = File.ReadAllLines(UpdatesFile)
      ' At least one item was handled and at least one was not, so between 1 and 19 of the 20
      ' lines remain.
      Assert.InRange(Records.Length, 1, 19)
      Assert.All(Records, Sub(Line) Assert.Matches("^Update\t\\Inbox\t\d+\.MAI$", Line))
    End If
  End Sub

  <Fact>
  Public Sub StopDuringVerificationKeepsIndexedItems()
    TestMail.NewMailbox("cancelverify", 10)
    MailboxSearch.UpdateSearchIndex(TestMail.Postoffice, "cancelverify", IndexingOptions.None)
    ' Messages 11 to 20 are added without update records, so only the verification can find them.
    For N As Integer = 11 To 20
      TestMail.WriteMessage("cancelverify", N)
    Next
    ' A frequency of 0 makes verification due on this run.
    TestMail.SetSetting("Verification Frequency", 0)
    TestMail.SetSetting("Throttle Delay", 200)
    MailboxSearch.RequestIndexingServiceUpdate(TestMail.Postoffice, "cancelverify", False)
    Manager.StartProcessing()
    TestMail.WaitUntil(Function() Not File.Exists(RequestFile(TestMail.Postoffice, "cancelverify", False)))
    Threading.Thread.Sleep(1000)
    Manager.StopProcessing()

    ' The verification was gathering the folder's 20 items: the 10 indexed ones stay and the
    ' items gathered so far are saved.
    Assert.Equal(10, TestMail.Found("cancelverify", "common").Length)
    ' The records saved by the stopped verification are Add lines for items gathered but not yet
    ' indexed.
    Dim Records As String() = File.ReadAllLines(MailboxSearch.GetUpdatesFile(TestMail.Postoffice, "cancelverify").FullName)
    Assert.InRange(Records.Length, 1, 19)
    Assert.All(Records, Sub(Line) Assert.Matches("^Add\t\\Inbox\t\d+\.MAI$", Line))
  End Sub

  <Fact>
  Public Sub ServiceWritesItsLogUnderLoggingDirectory()
    Dim LogDirectory As New DirectoryInfo(Path.Combine(CylaTiaConfiguration.LoggingDirectory.FullName, "MailboxSearchIndexing"))
    ' Deleting the directory first leaves only this run's log for Single to find.
    If LogDirectory.Exists Then LogDirectory.Delete(True)
    IndexingManager.InitialiseLogging()
    Manager.StartProcessing()
    Manager.StopProcessing()
    Dim LogFile As FileInfo = LogDirectory.GetFiles("*.log").Single()
    ' FileShare.ReadWrite lets the file be read even if the logger still holds it open.
    Using Reader As New StreamReader(LogFile.Open(FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
      Assert.Contains("Indexing Service stopping.", Reader.ReadToEnd())
    End Using
  End Sub

  ''' <summary>
  ''' Stops the service before request files are deleted, then clears both request directories so no
  ''' later test sees leftover requests.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Manager.StopProcessing()
    TestMail.ClearSettings()
    For Each Initialisation As Boolean In {True, False}
      For Each Request As FileInfo In MailboxSearch.GetIndexingRequestsDirectory(Initialisation).GetFiles("*.upd")
        Request.Delete()
      Next
    Next
  End Sub

End Class
