' Manages the on-disk Lucene.Net search index kept for each mailbox, plus the marker files and
' request files that coordinate it with an indexing service. Paths are derived from the postoffice
' and mailbox names: the index root holds the "Index" directory and the updates, reindex and lock
' marker files. The existence and size of those files are state shared with other processes, and
' they decide whether a full or minor update is needed. Searching checks that the mailbox and
' index exist, then combines the parsed text, a received-date range and an optional folder term
' into one query. It sorts by relevance or date and maps each hit to a MailboxItemId.
Imports System.IO
Imports System.Web.Script.Serialization
Imports Lucene.Net.Documents
Imports Lucene.Net.QueryParsers.Classic
Imports Lucene.Net.Search
Imports Lucene.Net.Analysis.Standard
Imports Lucene.Net.Index
Imports Lucene.Net.Store
Imports PriraTo
Imports PriraTo.IO

''' <summary>
''' Every member except SearchMailbox_JSON is Shared, so most callers use the class without creating
''' an instance.
''' </summary>
Public Class MailboxSearch

    ''' <summary>
    ''' These marker file names live inside each mailbox's index root. Only their presence, and for
    ''' the updates file its length, is examined here.
    ''' </summary>
    Private Const UpdatesFileName As String = "_srchidx.upd"
    Private Const ReindexFileName As String = "_srchidx.dty"
    Private Const LockFileName As String = "_srchidx.blk"

    Private Shared _IndexingServiceConfigurationDirectory As DirectoryInfo
    Private Shared _Log As log4net.ILog

    Public Shared Function GetSearchIndexRoot(ByVal PostofficeName As String, ByVal MailboxName As String) As DirectoryInfo
        ' The root is Postoffices\<postoffice>\INDEXROOT\<mailbox>. It is created on demand, so
        ' every getter below that goes through it also creates the directory as a side effect.
        Dim dirIndexRoot As New DirectoryInfo(String.Format("{0}\{1}\INDEXROOT\{2}",
                                                            CylaTiaConfiguration.PostofficesDirectory.FullName,
                                                            PostofficeName,
                                                            MailboxName))
        If Not dirIndexRoot.Exists Then
            dirIndexRoot.Create()
        End If
        Return dirIndexRoot
    End Function

    Public Shared Function GetSearchIndexLocation(ByVal PostofficeName As String, ByVal MailboxName As String) As DirectoryInfo
        Return GetSearchIndexRoot(PostofficeName, MailboxName).GetSubdirectory("Index", False)
    End Function

    Public Shared Function GetUpdatesFile(ByVal PostofficeName As String, ByVal MailboxName As String) As FileInfo
        Return GetSearchIndexRoot(PostofficeName, MailboxName).GetFile(UpdatesFileName)
    End Function

    Public Shared Function GetLockFile(ByVal PostofficeName As String, ByVal MailboxName As String) As FileInfo
        Return GetSearchIndexRoot(PostofficeName, MailboxName).GetFile(LockFileName)
    End Function

    Public Shared ReadOnly Property LockTimeout As TimeSpan
        Get
            ' The value is read as seconds and defaults to 60 seconds when the registry holds no
            ' value.
            Return TimeSpan.FromSeconds(CType(CylaTiaRegistry.GetValue("Services\Indexing",
                                                                          "Lock Timeout",
                                                                          TimeSpan.FromMinutes(1).TotalSeconds),
                                                                          Double))
        End Get
    End Property

    Public Shared Function GetReindexFile(ByVal PostofficeName As String, ByVal MailboxName As String) As FileInfo
        Return GetSearchIndexRoot(PostofficeName, MailboxName).GetFile(ReindexFileName)
    End Function

    Public Shared Sub UpdateSearchIndex(ByVal PostofficeName As String,
                                        ByVal MailboxName As String,
                                        ByVal Options As IndexingOptions)

        ' The identifier takes the mailbox name first and the postoffice second, the reverse of
        ' this method's parameters.
        Dim oUpdater As New IndexUpdater(New Core.UserAccountIdentifier(MailboxName, PostofficeName))
        oUpdater.UpdateSearchIndex(Options)
    End Sub

    Public Shared Function ReindexRequired(ByVal PostofficeName As String, ByVal MailboxName As String) As Boolean
        Dim bResult As Boolean
        Dim Reindex As FileInfo = GetReindexFile(PostofficeName, MailboxName)
        bResult = Reindex.Exists
        ' The marker is consumed by the check, so for a given marker only the first caller sees
        ' True.
        Reindex.Delete()
        Return bResult
    End Function

    Public Shared Sub MarkMailboxForReindex(ByVal PostofficeName As String, ByVal MailboxName As String)
        ' The empty file is created and its stream closed at once, and only its existence matters.
        ' Calling this again simply truncates the existing marker.
        Using GetReindexFile(PostofficeName, MailboxName).Create()
        End Using
    End Sub

    Public Shared Function DeleteSearchIndex(ByVal PostofficeName As String, ByVal MailboxName As String) As Boolean
        Dim bResult As Boolean = False
        Try
            ' GetSearchIndexRoot creates the root if it is missing, so deleting a mailbox that
            ' never had an index still returns True. False only results when the recursive delete
            ' throws, for example when a file is held open.
            GetSearchIndexRoot(PostofficeName, MailboxName).Delete(True)
            bResult = True
        Catch ex As Exception
            bResult = False
        End Try
        Return bResult
    End Function

    Public Shared Function SearchMailbox(ByVal PostofficeName As String,
                                         ByVal MailboxName As String,
                                         ByVal TabDelimitedSearchFields As String,
                                         ByVal SearchText As String,
                                         Optional ByVal MatchLimit As Integer = 1000,
                                         Optional ByVal SearchOrder As String = "Relevance",
                                         Optional ByVal sRestriction As String = "") As List(Of MailboxItemId)
        ' Passing DateTime.MinValue and DateTime.MaxValue as the bounds lets the received-date
        ' filter below cover the whole range.
        Return SearchMailbox(PostofficeName, MailboxName, TabDelimitedSearchFields, SearchText,
                             MatchLimit, SearchOrder, DateTime.MinValue, DateTime.MaxValue, sRestriction)
    End Function

    Public Shared Function SearchMailbox(ByVal PostofficeName As String,
                                         ByVal MailboxName As String,
                                         ByVal TabDelimitedSearchFields As String,
                                         ByVal SearchText As String,
                                         ByVal MatchLimit As Integer,
                                         ByVal SearchOrder As String,
                                         ByVal SearchAfter As DateTime,
                                         ByVal SearchBefore As DateTime,
                                         Optional ByVal sRestriction As String = "") As List(Of MailboxItemId)

        Dim Results As New List(Of MailboxItemId)

        ' Check mailbox exists
        Dim MailboxDir As DirectoryInfo = CylaTiaConfiguration.GetMailboxDirectory(PostofficeName, MailboxName)
        If MailboxDir.Exists Then

            ' Open the search index
            Dim SearchIndexDirectory As DirectoryInfo = GetSearchIndexLocation(PostofficeName, MailboxName)
            ' The directory is opened before the existence test, so both branches below dispose
            ' it.
            Dim SearchIndex As FSDirectory = FSDirectory.Open(SearchIndexDirectory)
            If DirectoryReader.IndexExists(SearchIndex) Then

                ' Now Query the search index
                Using analyzer As New StandardAnalyzer(Lucene.Net.Util.LuceneVersion.LUCENE_48)
                    Using reader As DirectoryReader = DirectoryReader.Open(SearchIndex)
                        Dim searcher As New IndexSearcher(reader)

                        ' With "Subject" & vbTab & "From", a term in SearchText can match in
                        ' either field.
                        Dim vFields As String() = Split(TabDelimitedSearchFields, vbTab)

                        Dim parser As New MultiFieldQueryParser(Lucene.Net.Util.LuceneVersion.LUCENE_48, vFields, analyzer)

                        Try

                            ' A parse failure on malformed text, or any failure while reading
                            ' hits, lands in the empty Catch below. The method then returns
                            ' whatever items were added before the failure, possibly none.
                            Dim query As Query = parser.Parse(SearchText)

                            ' Filter by received
                            Dim filterByReceived As NumericRangeQuery(Of Long) = NumericRangeQuery.NewInt64Range("Received",
                                                                                                                SearchAfter.GetUnixTimestamp, SearchBefore.GetUnixTimestamp, True, True)

                            ' Add in filter
                            ' http://stackoverflow.com/questions/1282848/lucene-net-how-to-sort-and-filter-query-results
                            Dim tQuery As New BooleanQuery
                            ' Every clause is MUST, so a hit must match the text, fall in the date
                            ' range and, when given, lie in the folder.
                            tQuery.Add(query, Occur.MUST)
                            tQuery.Add(filterByReceived, Occur.MUST)

                            If Not String.IsNullOrEmpty(sRestriction) Then
                                ' Restrict it to a particular folder if required
                                Dim filterByFolder As New TermQuery(New Term("FolderPath", sRestriction))
                                tQuery.Add(filterByFolder, Occur.MUST)
                            End If


                            Dim srf As SortField = SortField.FIELD_SCORE
                            ' Only the exact string "Date" changes the order. The reverse flag
                            ' puts the newest items first, and any other value, including
                            ' "Relevance", sorts by score.
                            If SearchOrder = "Date" Then
                                srf = New SortField("Received", SortFieldType.INT64, True)
                            End If

                            Dim sort As New Sort(srf)

                            Dim filter As New QueryWrapperFilter(tQuery)
                            ' MatchLimit caps the hit count, so the default of 1000 returns at
                            ' most 1000 items.
                            Dim hits As ScoreDoc() = searcher.Search(tQuery, filter, MatchLimit, sort).ScoreDocs

                            For Each hit As ScoreDoc In hits
                                Dim doc As Lucene.Net.Documents.Document = searcher.Doc(hit.Doc)
                                Dim ReceivedTimeStamp As Long = Long.Parse(doc.Get("Received"))
                                Dim ItemSize As String = doc.Get("Size")
                                ' Documents without a Size field report 0 rather than failing the
                                ' parse.
                                Dim Size As Long = If(Not String.IsNullOrEmpty(ItemSize), Long.Parse(ItemSize), 0)

                                ' HasAttachments is derived from whether the AttachmentNames field
                                ' holds any text.
                                Dim item As New MailboxItemId(doc.Get("FolderPath"),
                                                              doc.Get("ItemId"),
                                                              ReceivedTimeStamp.GetDateTimeFromUnixTimeStamp,
                                                              doc.Get("Subject"),
                                                              doc.Get("To"),
                                                              doc.Get("From"),
                                                              Not String.IsNullOrEmpty(doc.Get("AttachmentNames")),
                                                              Size)

                                Results.Add(item)

                            Next

                        Catch ex As Exception

                        End Try

                    End Using
                End Using
                SearchIndex.Dispose()

                Return Results

            Else
                SearchIndex.Dispose()
                ' These exceptions are thrown outside the Try, so callers of the Shared overloads
                ' see them. SearchMailbox_JSON does not, because it catches them.
                Throw New Exception("Search index does not exist for this mailbox")
            End If
        Else
            Throw New Exception(String.Format("Mailbox {0}@{1} does not exist", MailboxName, PostofficeName))
        End If
    End Function

    ''' <summary>
    ''' Goes through the first overload, so no date range applies. On success this returns a JSON
    ''' array of items. On any failure it returns "{}", an empty object.
    ''' </summary>
    Public Function SearchMailbox_JSON(ByVal Postoffice As String,
                                       ByVal Mailbox As String,
                                       ByVal SearchFieldsTabDelimited As String,
                                       ByVal Query As String,
                                       ByVal MaxRecords As Integer,
                                       ByVal SearchOrder As String,
                                       Optional ByVal sFolderRestriction As String = "") As String
        Dim sResult As String = "{}"
        Try
            Dim Serializer As New JavaScriptSerializer
            Dim oResults As List(Of MailboxItemId) = SearchMailbox(Postoffice, Mailbox,
                                                                   SearchFieldsTabDelimited, Query,
                                                                   MaxRecords, SearchOrder, sFolderRestriction)
            sResult = Serializer.Serialize(oResults)
        Catch ex As Exception
            ' Note: Return blank list if we achieve an exception (simplifies UI code and helps suppress errors)
        End Try
        Return sResult
    End Function

    Public Shared Function MailboxIsIndexedForSearching(ByVal PostofficeName As String, ByVal MailboxName As String) As Boolean
        Dim SearchIndexDirectory As DirectoryInfo = GetSearchIndexLocation(PostofficeName, MailboxName)
        Dim SearchIndex As FSDirectory = FSDirectory.Open(SearchIndexDirectory)
        Dim bIsIndexed As Boolean = False
        Try

            ' A corrupt index can throw here. That case is logged and treated as not indexed.
            bIsIndexed = DirectoryReader.IndexExists(SearchIndex)
        Catch ex As Exception
            Log.ErrorFormat("MailboxIsIndexedForSearching:: Index for {0}/{1} is corrupted. Exception: {2}",
                        PostofficeName, MailboxName, ex.Message)
        End Try
        SearchIndex.Dispose()
        If bIsIndexed Then
            ' Check there is no need to reindex this mailbox due to known corruption
            If ReindexRequired(PostofficeName, MailboxName) Then
                Return False
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function IndexUpdateRequired(ByVal PostofficeName As String, ByVal MailboxName As String) As Boolean
        ' Important to check for updates required file first so we avoid lock contention until strictly required
        Dim UpdatesRequired As FileInfo = GetUpdatesFile(PostofficeName, MailboxName)
        ' Returns False only when there is no updates file and the index is usable. Because of the
        ' short-circuit, the index is opened only when the updates file is absent.
        If Not UpdatesRequired.Exists AndAlso MailboxIsIndexedForSearching(PostofficeName, MailboxName) Then Return False
        Return True
    End Function

    Public Shared Function MinorIndexUpdateRequired(ByVal PostofficeName As String, ByVal MailboxName As String) As Boolean
        Dim UpdatesRequired As FileInfo = GetUpdatesFile(PostofficeName, MailboxName)
        If MailboxIsIndexedForSearching(PostofficeName, MailboxName) AndAlso UpdatesRequired.Exists Then
            ' Under 1000 bytes counts as minor: a 999-byte updates file gives True, and a
            ' 1000-byte file gives False.
            If UpdatesRequired.Length < 1000 Then Return True
        End If
        Return False
    End Function

    Public Shared Sub RequestIndexingServiceUpdate(ByVal PostofficeName As String, ByVal MailboxName As String, ByVal Initialisation As Boolean)
        Using GetIndexingRequestFile(PostofficeName, MailboxName, Initialisation).Create
        End Using
    End Sub

    Public Shared Function GetIndexingRequestsDirectory(ByVal Initialisation As Boolean, Optional ByVal bEnsureExists As Boolean = True) As DirectoryInfo
        ' Initialisation and update requests go to separate subdirectories so they can be
        ' processed as separate queues.
        Dim dirResult As DirectoryInfo = IndexingServiceConfigurationDirectory.GetSubdirectory(If(Initialisation, "InitialisationRequests", "UpdateRequests"), False)
        If bEnsureExists AndAlso Not dirResult.Exists Then dirResult.Create()
        Return dirResult
    End Function

    Public Shared ReadOnly Property IndexingServiceConfigurationDirectory As DirectoryInfo
        Get
            ' Lazily cached without locking, so concurrent first calls may each compute the same
            ' value.
            If _IndexingServiceConfigurationDirectory Is Nothing Then _IndexingServiceConfigurationDirectory = CylaTiaConfiguration.ConfigurationDirectory.GetSubdirectory("MailboxSearchIndexing", False)
            Return _IndexingServiceConfigurationDirectory
        End Get
    End Property

    Public Shared Function GetIndexingRequestFile(ByVal PostofficeName As String, ByVal MailboxName As String, ByVal Initialisation As Boolean) As FileInfo
        Return GetIndexingRequestsDirectory(Initialisation).GetFile(String.Format("{0}@{1}.upd", MailboxName, PostofficeName))
    End Function

    Private Shared ReadOnly Property Log As log4net.ILog
        Get
            If _Log Is Nothing Then _Log = log4net.LogManager.GetLogger(GetType(MailboxSearch))
            Return _Log
        End Get
    End Property

End Class
