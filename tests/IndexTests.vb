Imports System.IO
Imports CylaTia.MailboxSearching
Imports Xunit

''' <summary>
''' Builds and updates of the index of a mailbox written by the test.
''' </summary>
Public Class IndexTests

  ''' <summary>
  ''' Options defaults to None, so a plain call applies the pending updates. It also builds the
  ''' index when none exists yet, as the status test shows.
  ''' </summary>
  Private Shared Sub Update(Mailbox As String, Optional Options As IndexingOptions = IndexingOptions.None)
    MailboxSearch.UpdateSearchIndex(TestMail.Postoffice, Mailbox, Options)
  End Sub

  <Fact>
  Public Sub UpdatesFileRecordsAreMergedAndBadRecordsSkipped()
    TestMail.NewMailbox("merge", 4)
    Update("merge")
    ' 5.MAI is written only after the first build, so finding it at the end depends on the second
    ' update.
    TestMail.WriteMessage("merge", 5)
    ' Records pair up by item: 1.MAI is Add then Delete, 2.MAI is Update then Delete, and 3.MAI is
    ' Delete then Add. The last four lines are not a record, an unknown operation, an unknown
    ' kind, and a lower-case add for 5.MAI.
    TestMail.WriteUpdates("merge",
                          TestMail.Record("Item", "Add", "1.MAI"), TestMail.Record("Item", "Delete", "1.MAI"),
                          TestMail.Record("Item", "Update", "2.MAI"), TestMail.Record("Item", "Delete", "2.MAI"),
                          TestMail.Record("Item", "Delete", "3.MAI"), TestMail.Record("Item", "Add", "3.MAI"),
                          "not a record", TestMail.Record("Item", "Rename", "4.MAI"), TestMail.Record("Thing", "Delete", "4.MAI"),
                          TestMail.Record("Item", "add", "5.MAI"))
    ' 1.MAI keeps its entry from the build, 2.MAI and 3.MAI end up deleted, and 4.MAI keeps its
    ' entry because both its records are skipped. 5.MAI is expected too, although its only record
    ' spells the operation in lower case.
    Update("merge")
    ' A Delete after an Add drops both; it replaces an Update; an Add after it is ignored.
    Assert.Equal({"1.MAI", "4.MAI", "5.MAI"}, TestMail.Found("merge", "common"))
    ' Once its records are applied, the updates file is expected to be gone.
    Assert.False(MailboxSearch.GetUpdatesFile(TestMail.Postoffice, "merge").Exists)
  End Sub

  <Fact>
  Public Sub FolderDeleteRecordRebuildsWholeIndex()
    TestMail.NewMailbox("folderdelete", 1)
    Update("folderdelete")
    TestMail.WriteMessage("folderdelete", 2)
    ' The second record is built by hand in the same tab-separated layout, naming \Old, which this
    ' test never creates. No record names 2.MAI, so finding it shows that the whole mailbox was
    ' reindexed.
    TestMail.WriteUpdates("folderdelete", TestMail.Record("Folder", "Add", ""), String.Join(vbTab, "Folder", "Delete", "\Old", ""))
    Update("folderdelete")
    Assert.Equal({"1.MAI", "2.MAI"}, TestMail.Found("folderdelete", "common"))
  End Sub

  <Fact>
  Public Sub MessageWithUnreadableDateIsStillIndexed()
    TestMail.NewMailbox("baddate", 1)
    ' The Date header does not parse, so in this setup the message list leaves its received date
    ' empty, and the build must still include the message.
    File.WriteAllText(Path.Combine(CylaTia.CylaTiaConfiguration.GetMailboxDirectory(TestMail.Postoffice, "baddate").FullName, "Inbox", "2.MAI"),
                      "Subject: Undated" & vbCrLf & "Date: sometime last week" & vbCrLf & vbCrLf & "common word2" & vbCrLf)
    Update("baddate")
    Assert.Equal({"1.MAI", "2.MAI"}, TestMail.Found("baddate", "common"))
  End Sub

  ''' <summary>
  ''' With ten messages, removing five leaves all ten old entries in place. Removing six makes
  ''' Verify rebuild the folder, so only the four remaining files are found.
  ''' </summary>
  <Theory>
  <InlineData(5, 10)>
  <InlineData(6, 4)>
  Public Sub VerifyRebuildsFolderOnlyWhenGapExceedsTrigger(Removed As Integer, Expected As Integer)
    TestMail.NewMailbox("verify", 10)
    Update("verify")
    For N As Integer = 1 To Removed
      TestMail.DeleteMessage("verify", N)
    Next
    Update("verify", IndexingOptions.Verify)
    Assert.Equal(Expected, TestMail.Found("verify", "common").Length)
  End Sub

  <Fact>
  Public Sub OptimiseMergesIntoOneSegment()
    TestMail.NewMailbox("optimise", 2)
    Update("optimise")
    TestMail.WriteUpdates("optimise", TestMail.Record("Item", "Update", "2.MAI"))
    Update("optimise")
    Dim Index As DirectoryInfo = MailboxSearch.GetSearchIndexLocation(TestMail.Postoffice, "optimise")
    ' The build plus one applied record leave two *.si files, and Optimise must merge them into
    ' one.
    Assert.Equal(2, Index.GetFiles("*.si").Length)
    Update("optimise", IndexingOptions.Optimise)
    Assert.Single(Index.GetFiles("*.si"))
  End Sub

  <Fact>
  Public Sub StatusFollowsIndexAndUpdatesFile()
    TestMail.NewMailbox("status", 1)
    Assert.False(MailboxSearch.MailboxIsIndexedForSearching(TestMail.Postoffice, "status"))
    Assert.True(MailboxSearch.IndexUpdateRequired(TestMail.Postoffice, "status"))
    Update("status")
    Assert.True(MailboxSearch.MailboxIsIndexedForSearching(TestMail.Postoffice, "status"))
    Assert.False(MailboxSearch.IndexUpdateRequired(TestMail.Postoffice, "status"))
    Assert.False(MailboxSearch.MinorIndexUpdateRequired(TestMail.Postoffice, "status"))
    Dim UpdatesFile As String = MailboxSearch.GetUpdatesFile(TestMail.Postoffice, "status").FullName
    ' A 999-byte updates file counts as a minor update, while a 1000-byte file no longer does.
    File.WriteAllText(UpdatesFile, New String("x"c, 999))
    Assert.True(MailboxSearch.MinorIndexUpdateRequired(TestMail.Postoffice, "status"))
    Assert.True(MailboxSearch.IndexUpdateRequired(TestMail.Postoffice, "status"))
    File.WriteAllText(UpdatesFile, New String("x"c, 1000))
    Assert.False(MailboxSearch.MinorIndexUpdateRequired(TestMail.Postoffice, "status"))
  End Sub

  <Fact>
  Public Sub ReindexMarkerIsReadOnceAndRebuildsIndex()
    TestMail.NewMailbox("reindex", 1)
    Update("reindex")
    MailboxSearch.MarkMailboxForReindex(TestMail.Postoffice, "reindex")
    Assert.True(MailboxSearch.ReindexRequired(TestMail.Postoffice, "reindex"))
    Assert.False(MailboxSearch.ReindexRequired(TestMail.Postoffice, "reindex"))
    TestMail.WriteMessage("reindex", 2)
    ' No record names 2.MAI, so finding it shows that the marker made the plain Update rebuild the
    ' index.
    MailboxSearch.MarkMailboxForReindex(TestMail.Postoffice, "reindex")
    Update("reindex")
    Assert.Equal({"1.MAI", "2.MAI"}, TestMail.Found("reindex", "common"))
  End Sub

  <Fact>
  Public Sub DeleteSearchIndexRemovesIndex()
    TestMail.NewMailbox("deleted", 1)
    Update("deleted")
    ' True reports the deletion, and afterwards the mailbox no longer counts as indexed.
    Assert.True(MailboxSearch.DeleteSearchIndex(TestMail.Postoffice, "deleted"))
    Assert.False(MailboxSearch.MailboxIsIndexedForSearching(TestMail.Postoffice, "deleted"))
  End Sub

End Class
