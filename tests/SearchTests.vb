Imports CylaTia.MailboxSearching
Imports Xunit

''' <summary>
''' Searches of the sample mailbox alice@company.
''' </summary>
Public Class SearchTests

  ''' <summary>
  ''' These are the five field names joined by tabs, the same list the example program passes.
  ''' </summary>
  Private Const AllFields As String = "Subject" & vbTab & "Body" & vbTab & "From" & vbTab & "To" & vbTab & "AttachmentNames"

  Public Sub New()
    ' xUnit makes a new instance for each test, so the sample index is recreated before every
    ' test.
    MailboxSearch.UpdateSearchIndex("company", "alice", IndexingOptions.ReCreate)
  End Sub

  Private Shared Function Search(Text As String) As List(Of MailboxItemId)
    Return MailboxSearch.SearchMailbox("company", "alice", AllFields, Text)
  End Function

  <Fact>
  Public Sub FindsItemsOfEveryFolder()
    ' Single fails unless exactly one item matches. Together these terms reach messages, a
    ' subfolder, attachment names, accented text, contacts, calendar and tasks.
    Dim Message As MailboxItemId = Search("zeppelin").Single()
    Assert.Equal("\Inbox", Message.FolderPath)
    Assert.Equal("1.MAI", Message.ItemId)
    Assert.Equal(New DateTime(2026, 3, 2, 8, 15, 0, DateTimeKind.Utc), Message.Received)
    Assert.True(Search("invoice-march.pdf").Single().HasAttachments)
    ' FolderPathDisplay gives the decoded name, while FolderPath keeps the encoded form that the
    ' next test passes as a folder.
    Assert.Equal("\Inbox\Répertoire", Search("harbour").Single().FolderPathDisplay)
    Assert.Equal("Café au lait", Search("café").Single().Subject)
    Assert.Equal("\Contacts", Search("frank@lighthouse.example").Single().FolderPath)
    Assert.Equal("\Calendar", Search("dentist").Single().FolderPath)
    Assert.Equal("\Tasks", Search("passport").Single().FolderPath)
  End Sub

  <Fact>
  Public Sub DateOrderRangeLimitAndFolderRestrictTheMatches()
    Dim Ids = Function(Items As List(Of MailboxItemId)) Items.Select(Function(Item) Item.ItemId).ToArray()
    ' Date order gives 3, 2, 1, 4. A limit of 1 keeps only the first of these, and the date range
    ' keeps 2.MAI and 1.MAI in the same order.
    Assert.Equal({"3.MAI", "2.MAI", "1.MAI", "4.MAI"}, Ids(MailboxSearch.SearchMailbox("company", "alice", "To", "alice", 10, "Date")))
    Assert.Equal({"3.MAI"}, Ids(MailboxSearch.SearchMailbox("company", "alice", "To", "alice", 1, "Date")))
    Assert.Equal({"2.MAI", "1.MAI"}, Ids(MailboxSearch.SearchMailbox("company", "alice", "To", "alice", 10, "Date",
                                                                     New DateTime(2026, 3, 1, 0, 0, 0, DateTimeKind.Utc),
                                                                     New DateTime(2026, 3, 15, 0, 0, 0, DateTimeKind.Utc))))
    Assert.Equal({"4.MAI"}, Ids(MailboxSearch.SearchMailbox("company", "alice", "To", "alice", 10, "Relevance", "\Inbox\R&AOk-pertoire")))
  End Sub

  <Fact>
  Public Sub BadQueryGivesEmptyList()
    ' An unbalanced query gives no matches instead of throwing.
    Assert.Empty(Search("subject:("))
  End Sub

  <Fact>
  Public Sub MissingMailboxOrIndexThrows()
    ' Assert.Throws matches the exact type, so both failures must be a plain Exception.
    Dim NoMailbox = Assert.Throws(Of Exception)(Function() MailboxSearch.SearchMailbox("company", "nobody", "Body", "x"))
    Assert.Contains("does not exist", NoMailbox.Message)
    TestMail.NewMailbox("unindexed", 1)
    Dim NoIndex = Assert.Throws(Of Exception)(Function() MailboxSearch.SearchMailbox(TestMail.Postoffice, "unindexed", "Body", "common"))
    Assert.Equal("Search index does not exist for this mailbox", NoIndex.Message)
  End Sub

  <Fact>
  Public Sub JsonIsArrayOfItemsOrEmptyObjectOnFailure()
    Dim Json As String = New MailboxSearch().SearchMailbox_JSON("company", "alice", AllFields, "zeppelin", 10, "Relevance")
    Assert.StartsWith("[{", Json)
    Assert.Contains("""ItemId"":""1.MAI""", Json)
    ' For a missing mailbox the JSON variant returns an empty object instead of throwing.
    Assert.Equal("{}", New MailboxSearch().SearchMailbox_JSON("company", "nobody", AllFields, "zeppelin", 10, "Relevance"))
  End Sub

  <Fact>
  Public Sub ItemsAreEqualByFolderAndIdAndShowDecodedFolder()
    Dim Item As New MailboxItemId("\Inbox\R&AOk-pertoire", "4.MAI", DateTime.Now, "Subject")
    ' Equality compares only the folder path and the item id, so the received time and subject
    ' play no part.
    Assert.Equal(New MailboxItemId("\Inbox\R&AOk-pertoire", "4.MAI"), Item)
    Assert.NotEqual(New MailboxItemId("\Inbox", "4.MAI"), Item)
    Assert.Equal("\Inbox\Répertoire", Item.FolderPathDisplay)
  End Sub

End Class
