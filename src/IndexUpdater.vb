' Keeps one mailbox's Lucene.Net full-text index in step with its folders, running as a queue
' worker whose Work calls UpdateIndex, which picks the options and hands off to UpdateSearchIndex.
' That method decides what to index: every item after a full rebuild, the folders whose document
' count has drifted when verifying, and the entries of the mailbox's updates file, all merged into
' one dictionary from item key to operation. For each entry the old document is deleted by
' FolderPath and ItemId, and for Add or Update a freshly filled document is added. The lock file
' guards every read, delete or append of the updates file, and CancellationPending is checked
' between items throughout. On cancellation the untouched entries go back to the updates file, or
' the mailbox is marked for a full reindex.
Imports System.Text.RegularExpressions

Imports Lucene.Net.Analysis.Standard
Imports Lucene.Net.Documents
Imports Lucene.Net.Index
Imports Lucene.Net.Search
Imports Lucene.Net.Store

Imports PriraTo

Public Class IndexUpdater
  Inherits PriraTo.Threading.QueueProcessingWorker

  ''' <summary>
  ''' Mailbox whose index this worker maintains; set by the constructor and used for the index, lock
  ''' and updates file locations and in every log message.
  ''' </summary>
  Private _MailboxId As UserAccountIdentifier

  Private Shared _Log As log4net.ILog
  ''' <summary>
  ''' Created on first access and then shared by every instance of the class.
  ''' </summary>
  Private Shared ReadOnly Property Log() As log4net.ILog
    Get
      If _Log Is Nothing Then
        _Log = log4net.LogManager.GetLogger(GetType(IndexUpdater))
      End If

      Return _Log
    End Get
  End Property

  ''' <summary>
  ''' Most unprocessed items a cancelled run may write back to the updates file; with more left
  ''' over, the mailbox is marked for a full reindex instead. Like the settings below, it is fetched
  ''' from CylaTiaRegistry on each access.
  ''' </summary>
  Private Shared ReadOnly Property CancelledItemsLimit() As Integer
    Get
      Return CInt(CylaTiaRegistry.GetValue("Services\Indexing", "Cancelled Items Limit", 1000))
    End Get
  End Property

  ''' <summary>
  ''' Verification skips any folder whose NumMessages exceeds this count, so large folders are never
  ''' recounted.
  ''' </summary>
  Private Shared ReadOnly Property VerificationFolderSizeLimit() As Integer
    Get
      Return CInt(CylaTiaRegistry.GetValue("Services\Indexing", "Verification Folder Size Limit", 10000))
    End Get
  End Property

  ''' <summary>
  ''' Verification rebuilds a folder only when its message count and its index document count differ
  ''' by more than this. With the value 5, 100 messages against 94 documents gives 6 and triggers a
  ''' rebuild, while 100 against 96 gives 4 and does not.
  ''' </summary>
  Private Shared ReadOnly Property VerificationSizeDifferentialTrigger() As Integer
    Get
      Return CInt(CylaTiaRegistry.GetValue("Services\Indexing", "Verification Size Differential Trigger", 5))
    End Get
  End Property

  ''' <summary>
  ''' Milliseconds to sleep after each item while gathering or indexing; zero or less turns the
  ''' pause off.
  ''' </summary>
  Private ReadOnly Property ThrottleDelay As Integer
    Get
      Return CInt(CylaTiaRegistry.GetValue("Services\Indexing", "Throttle Delay", 1))
    End Get
  End Property

  Private Sub ThrottlePause()
    If ThrottleDelay > 0 Then
      System.Threading.Thread.Sleep(ThrottleDelay)
    End If
  End Sub

  ''' <summary>
  ''' Returns the column's value unconverted, or DefaultValue when the column holds DBNull, so
  ''' callers can apply CStr or CDate without a DBNull check.
  ''' </summary>
  Private Function GetRowValue(Row As Data.DataRowView, FieldName As String, DefaultValue As Object) As Object
    Dim FieldValue As Object = DefaultValue

    If Not IsDBNull(Row(FieldName)) Then
      FieldValue = Row(FieldName)
    End If

    Return FieldValue
  End Function

  ''' <summary>
  ''' Appends an Add entry to ItemsForIndexing for every item of one folder. Only a top-level
  ''' Calendar, Tasks or Contacts folder, matched without regard to case, gets its own listing; any
  ''' other folder, including a subfolder with one of those names, is listed as mail messages. A
  ''' failing item is logged and skipped. A failing folder is logged and whatever it had already
  ''' added stays. Nothing is thrown to the caller.
  ''' </summary>
  Private Sub GetFolderItemsForIndexing(PostofficeName As String, MailboxName As String, FolderDataRow As DataRow, oFolders As CylaTia.MailFolders, ItemsForIndexing As Dictionary(Of MailboxItemId, IndexUpdateOperation))
    Dim FolderName As String = FolderDataRow("FolderName").ToString()
    Dim FolderParentRelativePath As String = FolderDataRow("FolderParentRelativePath").ToString()
    Dim FolderIsCalendar As Boolean = FolderName.Equals("Calendar", StringComparison.CurrentCultureIgnoreCase) And FolderParentRelativePath = "\"
    Dim FolderIsTasks As Boolean = FolderName.Equals("Tasks", StringComparison.CurrentCultureIgnoreCase) And FolderParentRelativePath = "\"
    Dim FolderIsContacts As Boolean = FolderName.Equals("Contacts", StringComparison.CurrentCultureIgnoreCase) And FolderParentRelativePath = "\"
    Dim FolderIsMessagesFolder As Boolean = Not (FolderIsCalendar Or FolderIsTasks Or FolderIsContacts)
    ' Built from the encoded parent path and name. Verification searches the index's FolderPath
    ' field for this same string, so both must be built alike.
    Dim RelativeFolderPath As String = FolderDataRow("FolderParentRelativePathEncoded").ToString() & FolderDataRow("FolderNameEncoded").ToString()

    Try
      Log.DebugFormat("Processing folder {0}:{1}.", MailboxId, RelativeFolderPath)
      ' A folder that is not available adds nothing and logs nothing.
      If oFolders.IsFolderAvailable(RelativeFolderPath) Then
        If FolderIsMessagesFolder Then
          Dim oMailboxMessages As New CylaTia.Messages.MailMessages()
          oMailboxMessages.Postoffice = PostofficeName
          oMailboxMessages.UserName = MailboxName
          oMailboxMessages.RelativeFolderPath = RelativeFolderPath

          Dim oTable As Data.DataView = oMailboxMessages.ListMessages("", "")
          If oTable IsNot Nothing Then
            For Each MessageRow As Data.DataRowView In oTable
              Dim MessageId As String = MessageRow("MessageId")
              ' Only ids ending in .MAI, in any case, are scheduled; the rest are logged as
              ' warnings and skipped.
              If MessageId.EndsWith(".MAI", StringComparison.OrdinalIgnoreCase) Then
                Try
                  Log.DebugFormat("Scheduling message {0}:{1}\{2} for indexing.", MailboxId, RelativeFolderPath, MessageId)
                  ' Without a RECEIVED value the date stays DateTime.MinValue.
                  Dim ReceivedDate As DateTime = DateTime.MinValue
                  Dim sReceived As String = CStr(GetRowValue(MessageRow, "RECEIVED", String.Empty))
                  If Not String.IsNullOrEmpty(sReceived) Then
                    ReceivedDate = modTime.UTDateToDate(sReceived)
                  End If
                  ' The item is flagged as having attachments only when the Attachments column
                  ' equals "1"; DBNull becomes an empty string and so gives False.
                  Dim MailboxItemId As New MailboxItemId(RelativeFolderPath, MessageId, ReceivedDate, CStr(GetRowValue(MessageRow, "Subject", String.Empty)), CStr(GetRowValue(MessageRow, "To", String.Empty)), CStr(GetRowValue(MessageRow, "From", String.Empty)), GetRowValue(MessageRow, "Attachments", String.Empty) = "1", 0)

                  ' Dictionary.Add throws when an equal key is already present; the catch below
                  ' logs it and the first entry stays.
                  ItemsForIndexing.Add(MailboxItemId, IndexUpdateOperation.Add)

                Catch ex As Exception
                  Log.ErrorFormat("Failed to schedule message ({1}\{2}) for {0}: {3}", MailboxId, RelativeFolderPath, MessageId, ex.Message)
                  Log.DebugFormat("Exception scheduling message ({1}\{2}) for {0}:" & vbCrLf & "{3}", MailboxId, RelativeFolderPath, MessageId, ex.ToString)
                End Try
              Else
                Log.WarnFormat("Ignoring message ({1}\{2}) for {0} because it is not .MAI.", MailboxId, RelativeFolderPath, MessageId)
              End If

              ' Checked after every item, so a cancelled run returns with the folder only partly
              ' scheduled. The throttle pause follows each item, including skipped ones.
              If CancellationPending Then
                Exit For
              End If

              ThrottlePause()
            Next
          End If
        ElseIf FolderIsContacts Then
          Dim Contacts As New CylaTia.MailboxContact.ContactsEx()
          Contacts.Postoffice = PostofficeName
          Contacts.UserName = MailboxName
          Contacts.RelativeFolderPath = RelativeFolderPath

          Dim Entries As Data.DataView = Contacts.ListContacts(False)
          If Entries IsNot Nothing Then
            For Each ContactRow As Data.DataRowView In Entries
              Dim ContactId As String = ContactRow("MessageId")
              Try
                Log.DebugFormat("Scheduling contact {0}:{1}\{2} for indexing.", MailboxId, RelativeFolderPath, ContactId)
                ' For contacts, the FullName column fills the subject slot and Email fills the
                ' from slot, with no date.
                Dim MailboxItemId As New MailboxItemId(RelativeFolderPath, ContactId, DateTime.MinValue, CStr(GetRowValue(ContactRow, "FullName", String.Empty)), "", CStr(GetRowValue(ContactRow, "Email", String.Empty)), "0", 0)
                ItemsForIndexing.Add(MailboxItemId, IndexUpdateOperation.Add)

              Catch ex As Exception
                Log.ErrorFormat("Failed to schedule contact ({1}\{2}) for {0}: {3}", MailboxId, RelativeFolderPath, ContactId, ex.Message)
                Log.DebugFormat("Exception scheduling contact ({1}\{2}) for {0}:" & vbCrLf & "{3}", MailboxId, RelativeFolderPath, ContactId, ex.ToString)
              End Try

              If CancellationPending Then
                Exit For
              End If

              ThrottlePause()
            Next
          End If
        ElseIf FolderIsCalendar Then
          ' Appointments are listed by postoffice and mailbox alone, into a table whose columns
          ' AddColumnsMessagesTable sets up; RelativeFolderPath is only used for the keys.
          Dim Appointments As New CylaTia.MailboxAppointment.AppointmentItems
          Appointments.Postoffice = PostofficeName
          Appointments.Mailbox = MailboxName

          Dim oTable As New DataTable("Appointments")
          Appointments.AddColumnsMessagesTable(oTable)
          Dim oTableView As New DataView(oTable)
          Appointments.ListAppointmentsEx(oTableView, PostofficeName, MailboxName, 0, -1, #1/1/1970#, 0, #1/1/1970#, #1/1/1970#)

          ' The view is built here, so unlike the other branches it cannot be Nothing; an empty
          ' listing just skips the loop.
          For Each AppointmentRow As DataRowView In oTableView
            Dim AppointmentId As String = AppointmentRow("MessageID")
            Try
              Log.DebugFormat("Scheduling appointment {0}:{1}\{2} for indexing.", MailboxId, RelativeFolderPath, AppointmentId)
              ' StartDate serves as the item's date, or DateTime.MinValue when it is DBNull.
              Dim MailboxItemId As New MailboxItemId(RelativeFolderPath, AppointmentId, CDate(GetRowValue(AppointmentRow, "StartDate", DateTime.MinValue)), CStr(GetRowValue(AppointmentRow, "Subject", String.Empty)), "", "", "0", 0)
              ItemsForIndexing.Add(MailboxItemId, IndexUpdateOperation.Add)

            Catch ex As Exception
              Log.ErrorFormat("Failed to schedule appointment ({1}\{2}) for {0}: {3}", MailboxId, RelativeFolderPath, AppointmentId, ex.Message)
              Log.DebugFormat("Exception scheduling appointment ({1}\{2}) for {0}:" & vbCrLf & "{3}", MailboxId, RelativeFolderPath, AppointmentId, ex.ToString)
            End Try

            If CancellationPending Then
              Exit For
            End If

            ThrottlePause()
          Next
        ElseIf FolderIsTasks Then
          Dim Tasks As New CylaTia.MailboxTaskList.TaskList
          Tasks.Postoffice = PostofficeName
          Tasks.UserName = MailboxName
          ' Tasks are always listed from \Tasks, while the keys use the row's encoded
          ' RelativeFolderPath.
          Tasks.RelativeFolderPath = "\Tasks"

          Dim oTable As Data.DataView = Tasks.ListTasks(0)
          ' Rows are read only when IndexResult is set after ListTasks; otherwise the folder adds
          ' nothing.
          If Tasks.IndexResult Then
            For Each TaskRow As DataRowView In oTable
              Dim TaskId As String = TaskRow("MessageID")
              Try
                Log.DebugFormat("Scheduling task {0}:{1}\{2} for indexing.", MailboxId, RelativeFolderPath, TaskId)
                ' DueDate serves as the item's date, or DateTime.MinValue when it is DBNull.
                Dim MailboxItemId As New MailboxItemId(RelativeFolderPath, TaskId, CDate(GetRowValue(TaskRow, "DueDate", DateTime.MinValue)), CStr(GetRowValue(TaskRow, "Subject", String.Empty)), "", "", "0", 0)
                ItemsForIndexing.Add(MailboxItemId, IndexUpdateOperation.Add)

              Catch ex As Exception
                Log.ErrorFormat("Failed to schedule task ({1}\{2}) for {0}: {3}", MailboxId, RelativeFolderPath, TaskId, ex.Message)
                Log.DebugFormat("Exception scheduling task ({1}\{2}) for {0}:" & vbCrLf & "{3}", MailboxId, RelativeFolderPath, TaskId, ex.ToString)
              End Try

              If CancellationPending Then
                Exit For
              End If

              ThrottlePause()
            Next
          End If
        End If
      End If

    Catch ex As Exception
      ' Any failure outside the per-item handlers ends this folder only; entries already added are
      ' kept.
      Log.ErrorFormat("Failed to process folder for {0} ({1}): {2}", MailboxId, RelativeFolderPath, ex.Message)
      Log.DebugFormat("Exception processing folder for {0}:" & vbCrLf & "{1}", MailboxId, ex.ToString)
    End Try
  End Sub

  ''' <summary>
  ''' Schedules every item of every folder for Add, for use when the index is rebuilt from empty.
  ''' The result is never Nothing; on failure it holds whatever was gathered before the exception.
  ''' </summary>
  Private Function GetAllMailboxItemsForIndexing(PostofficeName As String, MailboxName As String) As Dictionary(Of MailboxItemId, IndexUpdateOperation)
    Dim ItemsForIndexing As New Dictionary(Of MailboxItemId, IndexUpdateOperation)

    Try
      Dim oFolders As New CylaTia.MailFolders

      Dim FolderTable As DataSet = oFolders.GetFolders(PostofficeName, MailboxName, String.Empty, "\", True)

      ' All items are about to be rescheduled, so the pending entries in the updates file are
      ' dropped first, under the lock file. Without the lock the file stays and is read again on a
      ' later run.
      Dim LockFile As System.IO.FileInfo = MailboxSearch.GetLockFile(PostofficeName, MailboxName)
      Using oFileLockAcquirerPrimitive As New Threading.FileLockAcquirerPrimitive(LockFile, MailboxSearch.LockTimeout)
        If oFileLockAcquirerPrimitive.IsLocked Then
          Dim UpdatesFile As System.IO.FileInfo = MailboxSearch.GetUpdatesFile(PostofficeName, MailboxName)
          If UpdatesFile.Exists Then
            Log.InfoFormat("Deleting updates file for {0} before scheduling all mailbox items for indexing.", MailboxId)
            UpdatesFile.Delete()
          End If
        Else
          Log.WarnFormat("Unable to obtain exclusive access to updates file for {0}; could not delete updates file before scheduling all mailbox items for indexing.", MailboxId)
        End If
      End Using

      ' Cancellation is checked between folders as well as between items, so a cancelled rebuild
      ' returns a partial dictionary.
      For Each Row As Data.DataRow In FolderTable.Tables(0).Rows
        GetFolderItemsForIndexing(PostofficeName, MailboxName, Row, oFolders, ItemsForIndexing)

        If CancellationPending Then
          Exit For
        End If
      Next
    Catch ex As Exception
      Log.ErrorFormat("GetAllMailboxItemsForIndexing: Failed to process items for {0}: {1}", MailboxId, ex.Message)
      Log.DebugFormat("GetAllMailboxItemsForIndexing: Exception processing folder for {0}:" & vbCrLf & "{1}", MailboxId, ex.ToString)
    End Try

    Return ItemsForIndexing
  End Function

  ''' <summary>
  ''' Counts the documents a search matches and keeps no scores. Lucene hands Collect ids relative
  ''' to the current segment, so SetNextReader stores that segment's DocBase and Collect adds it:
  ''' doc 3 in a segment whose DocBase is 500 is stored as 503. Accepting out-of-order documents
  ''' does no harm because only the Count of the list is used.
  ''' </summary>
  Private Class DocumentIndexCollector
    Implements ICollector

    Private _DocumentIndexes As List(Of Integer) = New List(Of Integer)
    Public ReadOnly Property DocumentIndexes() As List(Of Integer)
      Get
        Return _DocumentIndexes
      End Get
    End Property

    Private docBase As Integer

    Public Sub Collect(ByVal doc As Integer) Implements ICollector.Collect
      _DocumentIndexes.Add(docBase + doc)
    End Sub

    Public Sub SetNextReader(ByVal context As AtomicReaderContext) Implements ICollector.SetNextReader
      Me.docBase = context.DocBase
    End Sub

    Public Sub SetScorer(ByVal scorer As Scorer) Implements ICollector.SetScorer
    End Sub

    Public ReadOnly Property AcceptsDocsOutOfOrder() As Boolean Implements ICollector.AcceptsDocsOutOfOrder
      Get
        Return True
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Finds folders whose index has drifted from the mailbox. For each folder of at most
  ''' VerificationFolderSizeLimit messages, it counts the index documents whose FolderPath term
  ''' equals the folder's encoded path. When that count and NumMessages differ by more than
  ''' VerificationSizeDifferentialTrigger, every item of the folder is scheduled for Add and the
  ''' folder's documents are deleted through the writer. The returned dictionary is then handed to
  ''' GetItemsForIndexing, which merges the updates file into it.
  ''' </summary>
  Private Function GetItemsForIndexingVerification(PostofficeName As String, MailboxName As String, Indexer As IndexWriter) As Dictionary(Of MailboxItemId, IndexUpdateOperation)
    Dim ItemsForIndexing As New Dictionary(Of MailboxItemId, IndexUpdateOperation)

    Try
      Dim oFolders As New CylaTia.MailFolders

      Dim FolderTable As DataSet = oFolders.GetFolders(PostofficeName, MailboxName, String.Empty, "\", True)

      For Each FolderRow As DataRow In FolderTable.Tables(0).Rows
        Dim RelativeFolderPath As String = FolderRow("FolderParentRelativePathEncoded").ToString() & FolderRow("FolderNameEncoded").ToString()
        Dim NumItems As Integer = CInt(FolderRow("NumMessages"))

        If NumItems <= VerificationFolderSizeLimit Then
          Dim query As New TermQuery(New Term("FolderPath", RelativeFolderPath))

          Dim DocumentIndexCount = 0
          ' The reader is opened from the writer with applyAllDeletes set, so deletions buffered
          ' for earlier folders in this loop are already reflected in the count. A new reader is
          ' opened for each folder and disposed right after counting.
          Using reader As DirectoryReader = DirectoryReader.Open(Indexer, True)
            Dim searcher As New IndexSearcher(reader)
            Dim oCollector As New DocumentIndexCollector
            searcher.Search(query, oCollector)
            DocumentIndexCount = oCollector.DocumentIndexes.Count
          End Using

          Log.DebugFormat("Verifying folder {0}:{1} - {2} mailbox items, {3} index items.", MailboxId, RelativeFolderPath, NumItems, DocumentIndexCount)
          ' The folder's documents are deleted only once all its items are rescheduled, so a
          ' cancellation seen here or while they are gathered does not empty the folder.
          If Not CancellationPending Then
            If Math.Abs(NumItems - DocumentIndexCount) > VerificationSizeDifferentialTrigger Then
              GetFolderItemsForIndexing(PostofficeName, MailboxName, FolderRow, oFolders, ItemsForIndexing)

              If Not CancellationPending Then
                ' The delete is only buffered in the writer. The folder's documents come back when
                ' UpdateSearchIndex adds the scheduled items, and each of those adds first deletes
                ' by FolderPath and ItemId anyway.
                Indexer.DeleteDocuments(query)
              End If
            End If
          End If
        Else
          Log.DebugFormat("Not verifying folder {0}:{1} because it contains too many items ({2} > {3}).", MailboxId, RelativeFolderPath, NumItems, VerificationFolderSizeLimit)
        End If

        If CancellationPending Then
          Exit For
        End If
      Next
    Catch ex As Exception
      Log.ErrorFormat("GetItemsForIndexingVerification: Failed to process items for {0}: {1}", MailboxId, ex.Message)
      Log.DebugFormat("GetItemsForIndexingVerification: Exception processing folder for {0}:" & vbCrLf & "{1}", MailboxId, ex.ToString)
    End Try

    Return ItemsForIndexing
  End Function

  ''' <summary>
  ''' Merges one operation into the pending set, and a new key is simply added. A Delete removes an
  ''' existing entry: it cancels out an earlier Add, leaving nothing, and it replaces an earlier
  ''' Update or Delete. Any other operation on a key already present is dropped, so the earlier one
  ''' wins: Delete then Add leaves Delete, and Add then Update leaves Add.
  ''' </summary>
  Private Sub ScheduleIndexUpdateOperation(ItemsForIndexing As Dictionary(Of MailboxItemId, IndexUpdateOperation), Operation As IndexUpdateOperation, ItemId As MailboxItemId)
    Dim AddToDictionary As Boolean = True

    If ItemsForIndexing.ContainsKey(ItemId) Then
      Dim ExistingIndexUpdateOperation As IndexUpdateOperation = ItemsForIndexing(ItemId)
      Log.DebugFormat("Found existing matching operation: {0} {1}\{2}.", ExistingIndexUpdateOperation, ItemId.FolderPath, ItemId.ItemId)

      If Operation = IndexUpdateOperation.Delete Then
        ItemsForIndexing.Remove(ItemId)
        If ExistingIndexUpdateOperation = IndexUpdateOperation.Add Then
          AddToDictionary = False
          Log.Debug("Removing existing add operation, because the item was also deleted.")
        Else
          Log.Debug("Replacing existing operation with this delete operation.")
        End If
      Else
        AddToDictionary = False
        Log.Debug("Ignoring this duplicate operation, because the item is already scheduled for indexing.")
      End If
    End If

    If AddToDictionary Then
      ItemsForIndexing.Add(ItemId, Operation)
    End If
  End Sub

  ''' <summary>
  ''' Reads the mailbox's updates file and merges its entries into ItemsForIndexing, creating the
  ''' dictionary when it arrives as Nothing. On return ItemsForIndexing is Nothing only when a
  ''' folder deletion was read, which tells the caller to rebuild the whole index. All reading, and
  ''' the deletion of the file, happen under the lock file. When the lock cannot be obtained, the
  ''' dictionary comes back unchanged and the file stays for a later run.
  ''' </summary>
  Private Sub GetItemsForIndexing(PostofficeName As String, MailboxName As String, Indexer As IndexWriter, ByRef ItemsForIndexing As Dictionary(Of MailboxItemId, IndexUpdateOperation))
    Try
      Dim LockFile As System.IO.FileInfo = MailboxSearch.GetLockFile(PostofficeName, MailboxName)
      Dim UpdatesFile As System.IO.FileInfo = MailboxSearch.GetUpdatesFile(PostofficeName, MailboxName)

      If ItemsForIndexing Is Nothing Then
        ItemsForIndexing = New Dictionary(Of MailboxItemId, IndexUpdateOperation)
      End If

      Dim NeedToCompletelyReIndex As Boolean = False

      Using oFileLockAcquirerPrimitive As New Threading.FileLockAcquirerPrimitive(LockFile, MailboxSearch.LockTimeout)
        If oFileLockAcquirerPrimitive.IsLocked Then
          If UpdatesFile.Exists Then
            Log.DebugFormat("Processing updates file for {0}.", MailboxId)
            Using oStream As New System.IO.StreamReader(UpdatesFile.Open(System.IO.FileMode.Open))
              ' Reading stops on cancellation, at end of file, or as soon as a full reindex is
              ' known to be needed, since any further lines would be discarded anyway.
              While Not CancellationPending AndAlso Not oStream.EndOfStream AndAlso Not NeedToCompletelyReIndex
                Dim Line As String = oStream.ReadLine()
                Try
                  Log.DebugFormat("Parsing update request: [{0}].", Line)
                  'This regex matches items with and without and item type (which results in folders being specified for indexing)
                  Dim UpdateRequestRegex As Match = Regex.Match(Line, "^(?:(?<ItemType>[^\t]+)\t)?(?<Operation>[^\t]+)\t(?<FolderPath>[^\t]+)\t(?<ItemId>[^\t]*)$")
                  ' For Delete<TAB>\Inbox<TAB>42.MAI the type defaults to Item, while
                  ' Folder<TAB>Delete<TAB>\Old<TAB> names a folder with an empty item id. A line
                  ' that does not match is logged and skipped by the catch below.
                  If UpdateRequestRegex.Success Then
                    Dim ItemType As String = "Item"
                    If UpdateRequestRegex.Groups("ItemType").Success Then
                      ItemType = UpdateRequestRegex.Groups("ItemType").Value
                    End If

                    ' Parsing ignores case, so add and ADD both work; an unknown name throws, and
                    ' the line is logged and skipped.
                    Dim Operation As IndexUpdateOperation = [Enum].Parse(GetType(IndexUpdateOperation), UpdateRequestRegex.Groups("Operation").Value, True)
                    ' Mixed or repeated separators are collapsed below to a single backslash, so
                    ' //Inbox//Sub becomes \Inbox\Sub.
                    Dim RelativeFolderPath As String = UpdateRequestRegex.Groups("FolderPath").Value
                    'Replacing multiple slashes with single slashes
                    RelativeFolderPath = Regex.Replace(RelativeFolderPath, "[\\/]+", "\")

                    If ItemType = "Item" Then
                      ' Only the folder path and the item id are known from the file.
                      Dim ItemId As New MailboxItemId(RelativeFolderPath, UpdateRequestRegex.Groups("ItemId").Value)
                      ScheduleIndexUpdateOperation(ItemsForIndexing, Operation, ItemId)
                    ElseIf ItemType = "Folder" Then
                      If Operation = IndexUpdateOperation.Add Then
                        'If a folder is new, then we ignore it, because either the folder contains new items (in which 
                        'case those new items will be individually verified when a new item comes in to the folder), or the
                        'folder contains no items (and hence we can ignore it).
                        Continue While
                      Else
                        'The only thing we can do with folders is delete them, and that requires that we recompletely reindex (for now)
                        NeedToCompletelyReIndex = True
                      End If
                    Else
                      ' Thrown only to reach the catch below, which logs the line and moves on;
                      ' the invalid-request throw further down works the same way.
                      Throw New Exception(String.Format("Invalid item type: {0}", ItemType))
                    End If
                  Else
                    Throw New Exception(String.Format("Invalid update request: [{0}]", Line))
                  End If

                Catch ex As Exception
                  Log.ErrorFormat("Failed to process update for {0} ({1}): {2}", MailboxId, Line, ex.Message)
                  Log.DebugFormat("Exception processing update for {0}:" & vbCrLf & "{1}", MailboxId, ex.ToString)
                End Try
              End While
            End Using

            ' On cancellation the file is kept whole, including lines already merged. Those lines,
            ' and any written back by the cancelled run, are read again next time and merged by
            ' ScheduleIndexUpdateOperation. After a folder deletion the unread lines go with the
            ' file, because every item will be rescheduled.
            If Not CancellationPending Then
              Log.InfoFormat("Deleting updates file for {0} after processing.", MailboxId)
              UpdatesFile.Delete()
            End If
          Else
            Log.DebugFormat("Updates file for {0} does not exist.", MailboxId)
          End If
        Else
          Log.WarnFormat("Unable to obtain exclusive access to updates file for {0}; index update postponed.", MailboxId)
        End If
      End Using

      If NeedToCompletelyReIndex Then
        ' Discards everything gathered, including any verification entries, as the signal for a
        ' full rebuild.
        ItemsForIndexing = Nothing
      End If
    Catch ex As Exception
      Log.ErrorFormat("GetItemsForIndexing: Failed to process items for {0}: {1}", MailboxId, ex.Message)
      Log.DebugFormat("GetItemsForIndexing: Exception processing folder for {0}:" & vbCrLf & "{1}", MailboxId, ex.ToString)
    End Try
  End Sub

  ''' <summary>
  ''' Fills one reused document field from a store item property, decoded as a MIME header into
  ''' UTF-8 text. An empty PropertyName or a failed read sets the field to an empty string. This
  ''' matters because the same Field objects carry over from the previous item.
  ''' </summary>
  Private Sub SetFieldFromItem(Field As Field, Item As StoreItem, ItemId As String, PropertyName As String)
    Dim CellValue As String = String.Empty
    If Not String.IsNullOrEmpty(PropertyName) Then
      Try
        CellValue = PriraTo.TransferEncoding.DecodeMIMEHeader(CStr(Item.GetProperty(ItemId, PropertyName)), "UTF-8")
      Catch ex As Exception
        Log.WarnFormat("Unable to get {3} of {0}:{1}\{2}: {4}", MailboxId, Item.Folder, ItemId, PropertyName, ex.Message)
        Log.DebugFormat("Exception getting {3} of {0}:{1}\{2}:{4}{5}", MailboxId, Item.Folder, ItemId, PropertyName, vbCrLf, ex.ToString)
      End Try
    End If

    Field.SetStringValue(CellValue)
  End Sub

  ''' <summary>
  ''' Brings the index for MailboxId up to date. A missing index, a ReCreate option or a pending
  ''' reindex mark empties the index and schedules every item; otherwise verification, when asked
  ''' for, and the updates file decide what to touch. Each scheduled entry is then applied through
  ''' one writer, and the index is merged to one segment when Optimise is set. A cancelled run saves
  ''' its leftover entries or marks the mailbox for reindex. Throws when the mailbox directory does
  ''' not exist or the index lock cannot be obtained.
  ''' </summary>
  Public Sub UpdateSearchIndex(Options As IndexingOptions)
    Dim InitialiseIndex As Boolean
    Dim Postoffice As String = MailboxId.PostofficeName
    Dim Mailbox As String = MailboxId.Username
    Dim OptionsDescription As String = String.Empty
    ' Options is a bit set, so each flag is tested on its own.
    Dim ReCreate As Boolean = (Options And IndexingOptions.ReCreate) = IndexingOptions.ReCreate
    Dim Verify As Boolean = (Options And IndexingOptions.Verify) = IndexingOptions.Verify
    Dim Optimise As Boolean = (Options And IndexingOptions.Optimise) = IndexingOptions.Optimise

    ' ReCreate hides Verify in the description because the Verify branch is not run on a rebuild.
    ' Verify with Optimise logs as " (Verify and Optimise)", and no options logs nothing extra.
    If ReCreate Then
      OptionsDescription &= "ReCreate"
    ElseIf Verify Then
      OptionsDescription &= "Verify"
    End If
    If Optimise Then
      If Not String.IsNullOrEmpty(OptionsDescription) Then
        OptionsDescription &= " and "
      End If
      OptionsDescription &= "Optimise"
    End If
    If Not String.IsNullOrEmpty(OptionsDescription) Then
      OptionsDescription = String.Format(" ({0})", OptionsDescription)
    End If

    Log.InfoFormat("Updating search index for {0}{1}.", MailboxId, OptionsDescription)

    InitialiseIndex = False

    Dim MailboxDirectory As System.IO.DirectoryInfo = CylaTiaConfiguration.GetMailboxDirectory(Postoffice, Mailbox)
    If MailboxDirectory.Exists Then
      Try
        Dim IndexLocation As System.IO.DirectoryInfo = MailboxSearch.GetSearchIndexLocation(Postoffice, Mailbox)
        ' The index directory is created on first use; an empty directory then makes IndexExists
        ' False below.
        If Not IndexLocation.Exists Then
          IndexLocation.Create()
        End If

        Dim searchDirectory As FSDirectory = FSDirectory.Open(IndexLocation)

        Dim IndexExists As Boolean = DirectoryReader.IndexExists(searchDirectory)
        If Not IndexExists Then
          Log.InfoFormat("Index for {0} does not exist.", MailboxId)
        End If

        Using analyzer As StandardAnalyzer = New StandardAnalyzer(Lucene.Net.Util.LuceneVersion.LUCENE_48)
          ' CREATE starts a new index when none exists, and APPEND keeps the existing one. Opening
          ' the writer takes Lucene's write lock, so a second writer on the same mailbox fails
          ' here, and the catch at the end turns that failure into a clearer message.
          Using Indexer = New IndexWriter(searchDirectory, New IndexWriterConfig(Lucene.Net.Util.LuceneVersion.LUCENE_48, analyzer) With {.OpenMode = If(IndexExists, OpenMode.APPEND, OpenMode.CREATE)})
            Dim ItemsForIndexing As Dictionary(Of MailboxItemId, IndexUpdateOperation) = Nothing

            Dim NeedToRecreateIndex As Boolean = MailboxSearch.ReindexRequired(Postoffice, Mailbox)
            If NeedToRecreateIndex Then
              Log.InfoFormat("Reindex required for {0}.", MailboxId)
            End If

            ' Remembers that this run started from an empty index. If the run is cancelled before
            ' any entry is handled, the mailbox is marked for reindex so that the next run
            ' rebuilds again.
            If ReCreate OrElse NeedToRecreateIndex OrElse Not IndexExists Then
              InitialiseIndex = True
            End If

            If ReCreate OrElse NeedToRecreateIndex OrElse Not IndexExists Then
              Log.InfoFormat("Deleting contents of index for {0}, and getting all mailbox items for indexing.", MailboxId)
              ' Everything is rescheduled, so the old documents go first; DeleteAll is applied
              ' through the same writer that then adds the new ones.
              Indexer.DeleteAll()
              ItemsForIndexing = GetAllMailboxItemsForIndexing(Postoffice, Mailbox)
            Else
              If Verify Then
                Log.InfoFormat("Verifying the search index for {0}", MailboxId)
                ' Verification may already buffer folder deletions; GetItemsForIndexing then adds
                ' the updates file entries to the same dictionary.
                ItemsForIndexing = GetItemsForIndexingVerification(Postoffice, Mailbox, Indexer)
              End If

              Log.InfoFormat("Getting items for updating for {0}.", MailboxId)
              GetItemsForIndexing(Postoffice, Mailbox, Indexer, ItemsForIndexing)

              ' Nothing means a folder deletion was read from the updates file. The rebuild
              ' supersedes any verification deletions, since DeleteAll removes everything.
              If ItemsForIndexing Is Nothing Then
                Log.InfoFormat("Reindex required: deleting contents of index for {0}, and getting all mailbox items for indexing.", MailboxId)
                Indexer.DeleteAll()
                ItemsForIndexing = GetAllMailboxItemsForIndexing(Postoffice, Mailbox)
              End If
            End If

            Dim Iterations As Integer = 0
            ' The enumerator is taken once and kept, so after a cancellation the write-back can
            ' continue from the first entry not yet processed. The dictionary must not change
            ' after this point, or MoveNext throws.
            Dim Enumerator As Dictionary(Of MailboxItemId, IndexUpdateOperation).Enumerator = ItemsForIndexing.GetEnumerator()

            If Not CancellationPending Then
              Log.InfoFormat("Indexing {0} items for {1}.", ItemsForIndexing.Count, MailboxId)

              ' One Document and one set of fields are reused for every item, with each value
              ' overwritten before AddDocument. FolderPath and ItemId are stored unanalysed so
              ' that TermQuery matches them exactly, which the per-item delete and verification
              ' both need. Body is indexed but not stored, and Received and Size are stored 64-bit
              ' numbers.
              Dim FolderPathField As New Field("FolderPath", "", Field.Store.YES, Field.Index.NOT_ANALYZED)
              Dim ItemIdField As New Field("ItemId", "", Field.Store.YES, Field.Index.NOT_ANALYZED)
              Dim BodyField As New Field("Body", "", Field.Store.NO, Field.Index.ANALYZED)
              Dim SubjectField As New Field("Subject", "", Field.Store.YES, Field.Index.ANALYZED)
              Dim FromField As New Field("From", "", Field.Store.YES, Field.Index.ANALYZED)
              Dim ToField As New Field("To", "", Field.Store.YES, Field.Index.ANALYZED)
              Dim ReceivedField As New Int64Field("Received", 0, Field.Store.YES)
              Dim SizeField As New Int64Field("Size", 0, Field.Store.YES)
              Dim AttachmentField As New Field("AttachmentNames", "", Field.Store.YES, Field.Index.ANALYZED)

              Dim Document = New Document()
              Document.Add(FolderPathField)
              Document.Add(ItemIdField)
              Document.Add(BodyField)
              Document.Add(SubjectField)
              Document.Add(FromField)
              Document.Add(ToField)
              Document.Add(ReceivedField)
              Document.Add(SizeField)
              Document.Add(AttachmentField)

              ' CancellationPending is tested before MoveNext, so once cancellation is seen the
              ' enumerator has not moved past the last processed entry. Testing it after MoveNext
              ' would drop one entry from the write-back.
              While Not CancellationPending AndAlso Enumerator.MoveNext
                Dim ItemId As MailboxItemId = Enumerator.Current.Key
                Dim ItemOperation As IndexUpdateOperation = Enumerator.Current.Value

                ' Ids containing a vertical bar are neither deleted nor added, but they still
                ' count as processed.
                If Not ItemId.ItemId.Contains("|") Then
                  Try
                    Log.DebugFormat("Performing index update operation for {0}: {1} {2}\{3}.", MailboxId, ItemOperation, ItemId.FolderPath, ItemId.ItemId)

                    FolderPathField.SetStringValue(ItemId.FolderPath)
                    ItemIdField.SetStringValue(ItemId.ItemId)

                    ' Every operation first deletes the document with exactly this FolderPath and
                    ' ItemId. A Delete stops there, while Add and Update re-add afterwards, so
                    ' applying an Add twice never leaves two documents.
                    Dim DeleteQuery As Query = New TermQuery(New Term("FolderPath", ItemId.FolderPath))
                    Dim DeleteItemIdQuery As Query = New TermQuery(New Term("ItemId", ItemId.ItemId))

                    Dim DeleteBooleanQuery As New BooleanQuery
                    DeleteBooleanQuery.Add(DeleteQuery, Occur.MUST)
                    DeleteBooleanQuery.Add(DeleteItemIdQuery, Occur.MUST)

                    Indexer.DeleteDocuments(DeleteBooleanQuery)

                    Dim SkipItem As Boolean = False
                    If ItemOperation = IndexUpdateOperation.Add Or ItemOperation = IndexUpdateOperation.Update Then
                      ' The store-item branch needs an exact, case-sensitive match on the whole
                      ' path. Any other path, including subfolders of these three, is read as a
                      ' mail message.
                      Select Case ItemId.FolderPath
                        Case "\Calendar", "\Tasks", "\Contacts"
                          Dim oStoreItem As New StoreItem()
                          oStoreItem.Postoffice = Postoffice
                          oStoreItem.Mailbox = Mailbox
                          oStoreItem.Folder = ItemId.FolderPath

                          Select Case ItemId.FolderPath
                            Case "\Calendar"
                              oStoreItem.MessageClass = 2
                            Case "\Tasks"
                              oStoreItem.MessageClass = 3
                            Case "\Contacts"
                              oStoreItem.MessageClass = 1
                          End Select

                          ' If the folder cannot be opened or the item cannot be selected,
                          ' SkipItem is set, so the document deleted above is not replaced.
                          If oStoreItem.OpenFolder(1) Then
                            If oStoreItem.SelectItem(ItemId.ItemId) Then
                              Dim SubjectField_PropertyName As String = ""
                              Dim BodyField_PropertyName As String = ""
                              Dim Email_PropertyName As String = ""
                              Dim To_PropertyName As String = ""
                              Dim Attachment_PropertyName As String = ""
                              Dim Size_PropertyName As String = ""
                              Dim ModifiedDate_PropertyName As String = ""

                              ' Only the subject, date and, for contacts, e-mail properties differ
                              ' between the three folders. To, attachment names and Size have no
                              ' property here, so those fields are emptied and Size is 0. Contacts
                              ' have no date property, so their Received is 0.
                              Select Case ItemId.FolderPath
                                Case "\Calendar"
                                  SubjectField_PropertyName = "PR_SUBJECT"
                                  ModifiedDate_PropertyName = "PR_START_DATE"
                                Case "\Tasks"
                                  SubjectField_PropertyName = "PR_SUBJECT"
                                  ModifiedDate_PropertyName = "PR_BNP_DueDate"
                                Case "\Contacts"
                                  SubjectField_PropertyName = "PR_DISPLAY_NAME"
                                  Email_PropertyName = "PR_EMAIL_ADDRESS"
                              End Select
                              BodyField_PropertyName = "PR_NOTE"

                              SetFieldFromItem(SubjectField, oStoreItem, ItemId.ItemId, SubjectField_PropertyName)
                              SetFieldFromItem(BodyField, oStoreItem, ItemId.ItemId, BodyField_PropertyName)
                              SetFieldFromItem(FromField, oStoreItem, ItemId.ItemId, Email_PropertyName)
                              SetFieldFromItem(ToField, oStoreItem, ItemId.ItemId, To_PropertyName)
                              SetFieldFromItem(AttachmentField, oStoreItem, ItemId.ItemId, Attachment_PropertyName)

                              Dim Size As Long = 0
                              If Not String.IsNullOrEmpty(Size_PropertyName) Then
                                Try
                                  Size = CLng(oStoreItem.GetProperty(ItemId.ItemId, Size_PropertyName))
                                Catch ex As Exception
                                  Log.WarnFormat("Unable to get {3} of {0}:{1}\{2}: {4}", MailboxId, ItemId.FolderPath, ItemId.ItemId, Size_PropertyName, ex.Message)
                                  Log.DebugFormat("Exception getting {3} of {0}:{1}\{2}:" & vbCrLf & "{4}", MailboxId, ItemId.FolderPath, ItemId.ItemId, Size_PropertyName, ex.ToString)
                                End Try
                              End If
                              SizeField.SetInt64Value(Size)

                              Dim ModifiedDateUnixTimestamp As Long = 0
                              If Not String.IsNullOrEmpty(ModifiedDate_PropertyName) Then
                                Try
                                  Dim ModifiedDateTime As DateTime = CDate(oStoreItem.GetProperty(ItemId.ItemId, ModifiedDate_PropertyName))
                                  ' The ticks are kept and only the kind is set to UTC, so a value
                                  ' of 09:00 is treated as 09:00 UTC rather than shifted from
                                  ' local time before DateExtensions.GetUnixTimestamp converts it.
                                  ModifiedDateTime = New DateTime(ModifiedDateTime.Ticks, DateTimeKind.Utc)
                                  ModifiedDateUnixTimestamp = DateExtensions.GetUnixTimestamp(ModifiedDateTime)
                                Catch ex As Exception
                                  Log.WarnFormat("Unable to get {3} of {0}:{1}\{2}: {4}", MailboxId, ItemId.FolderPath, ItemId.ItemId, ModifiedDate_PropertyName, ex.Message)
                                  Log.DebugFormat("Exception getting {3} of {0}:{1}\{2}:" & vbCrLf & "{4}", MailboxId, ItemId.FolderPath, ItemId.ItemId, ModifiedDate_PropertyName, ex.ToString)
                                End Try
                              End If
                              ReceivedField.SetInt64Value(ModifiedDateUnixTimestamp)
                            Else
                              SkipItem = True
                              Log.WarnFormat("Failed to select item {0}:{1}\{2}; ignoring item", MailboxId, ItemId.FolderPath, ItemId.ItemId)
                            End If
                          Else
                            SkipItem = True
                            Log.WarnFormat("Failed to open folder of {0}:{1}\{2}; ignoring item", MailboxId, ItemId.FolderPath, ItemId.ItemId)
                          End If
                        Case Else
                          Dim oMailMessage As New CylaTia.Messages.MailMessage()
                          oMailMessage.Postoffice = Postoffice
                          oMailMessage.UserName = Mailbox
                          oMailMessage.MessageID = ItemId.ItemId
                          oMailMessage.RelativeFolderPath = ItemId.FolderPath
                          oMailMessage.MarkAsRead = 0
                          ' A message that cannot be fetched is skipped, which leaves it deleted
                          ' from the index.
                          If oMailMessage.GetMessage(True, True, False, True, True, True, True, "") Then
                            BodyField.SetStringValue(oMailMessage.Body)
                            ' A missing subject or recipient list is stored as an empty string
                            ' rather than left over from the previous item.
                            SubjectField.SetStringValue(IIf(oMailMessage.Subject Is Nothing, "", oMailMessage.Subject))
                            FromField.SetStringValue(IIf(oMailMessage.FromRecipients Is Nothing, "", oMailMessage.FromRecipients))
                            ToField.SetStringValue(IIf(oMailMessage.ToRecipients Is Nothing, "", oMailMessage.ToRecipients))

                            Dim ModifiedDateUnixTimestamp As Long = 0
                            If Not String.IsNullOrEmpty(oMailMessage.MessageDate) Then
                              ' A date that fails to convert leaves Received at 0, and the
                              ' message is still indexed.
                              Try
                                Dim ReceivedDate As DateTime = modTime.UTDateToDate(modTime.ConvertMimeDateToUTDate(oMailMessage.MessageDate))
                                ModifiedDateUnixTimestamp = DateExtensions.GetUnixTimestamp(ReceivedDate)
                              Catch ex As Exception
                                Log.WarnFormat("Unable to get the date of {0}:{1}\{2}: {3}", MailboxId, ItemId.FolderPath, ItemId.ItemId, ex.Message)
                              End Try
                            End If
                            ReceivedField.SetInt64Value(ModifiedDateUnixTimestamp)

                            SizeField.SetInt64Value(CLng(oMailMessage.Size))

                            Dim AttachmentFileNames As New List(Of String)
                            ' Attachment names are looked up only when the message reports
                            ' attachments; otherwise an empty list clears the field. The names are
                            ' joined with spaces into an analysed field, so each one can be found
                            ' by its words.
                            If oMailMessage.Attachment Then
                              Dim AttachmentTable As Data.DataSet = oMailMessage.GetAttachments(True, False)
                              If (AttachmentTable IsNot Nothing) AndAlso (AttachmentTable.Tables(0).Rows.Count > 0) Then
                                For Each AttachmentRow As DataRow In AttachmentTable.Tables(0).Rows
                                  AttachmentFileNames.Add(CStr(AttachmentRow("ContentDepositionFileName")))
                                Next
                              End If
                            End If
                            AttachmentField.SetStringValue(String.Join(" ", AttachmentFileNames))
                          Else
                            SkipItem = True
                            Log.WarnFormat("Failed to get message {0}:{1}\{2}; ignoring item", MailboxId, ItemId.FolderPath, ItemId.ItemId)
                          End If
                      End Select

                      If Not SkipItem Then
                        ' AddDocument takes the field values as they stand during the call, which
                        ' is what allows the same Document and fields to be refilled for the next
                        ' entry.
                        Indexer.AddDocument(Document)
                      End If
                    End If
                  Catch ex As Exception
                    ' An exception once the delete has run leaves the item out of the index until
                    ' it is scheduled again; the loop carries on with the next entry.
                    Log.ErrorFormat("Failed to perform index update operation for {0} ({1} {2}\{3}): {4}", MailboxId, ItemOperation, ItemId.FolderPath, ItemId.ItemId, ex.Message)
                    Log.DebugFormat("Exception performing index update operation for {0}:" & vbCrLf & "{1}", MailboxId, ex.ToString)
                  End Try
                End If

                ' Counts every entry taken from the enumerator, skipped or failed ones included,
                ' so Count minus Iterations below is the number never reached.
                Iterations += 1
                ThrottlePause()
              End While
            End If

            If Optimise AndAlso Not CancellationPending Then
              Log.InfoFormat("Optimising index for {0}.", MailboxId)
              ' ForceMerge(1) merges the index down to a single segment; it is skipped once
              ' cancellation is requested.
              Indexer.ForceMerge(1)
            End If

            If CancellationPending Then
              Log.InfoFormat("Cancelled updating index for {0}.", MailboxId)
              ' With the limit at 1000, cancelling after 200 of 1500 entries leaves 1300 and marks
              ' the mailbox for reindex. Cancelling after 900 leaves 600, and those are written
              ' back.
              Dim UnprocessedItems As Integer = ItemsForIndexing.Count - Iterations
              ' A rebuild cancelled before its first entry has had its old documents deleted and
              ' nothing added, so it is marked for reindex rather than written back entry by
              ' entry.
              Dim ReindexInitialisationCancelled = InitialiseIndex AndAlso Iterations = 0
              If ReindexInitialisationCancelled Then
                Log.InfoFormat("Index initialisation cancelled for {0}; search index will be initialised next time.", MailboxId)
                MailboxSearch.MarkMailboxForReindex(Postoffice, Mailbox)
              ElseIf UnprocessedItems > CancelledItemsLimit Then
                Log.InfoFormat("Too many unprocessed items for {0}; search index will be recreated next time.", MailboxId)
                MailboxSearch.MarkMailboxForReindex(Postoffice, Mailbox)
              Else
                Log.InfoFormat("Recording {0} unprocessed items for {1}.", UnprocessedItems, MailboxId)
                Dim UpdatesFile As System.IO.FileInfo = MailboxSearch.GetUpdatesFile(Postoffice, Mailbox)
                Dim LockFile As System.IO.FileInfo = MailboxSearch.GetLockFile(Postoffice, Mailbox)

                Using oFileLockAcquirerPrimitive As New Threading.FileLockAcquirerPrimitive(LockFile, MailboxSearch.LockTimeout)
                  If oFileLockAcquirerPrimitive.IsLocked Then
                    ' Appends one line per remaining entry, with the operation, folder path and
                    ' item id separated by tabs and no item type, such as
                    ' Add<TAB>\Inbox<TAB>42.MAI. GetItemsForIndexing reads such lines as items and
                    ' parses the operation name back with Enum.Parse.
                    Using oStream As New System.IO.StreamWriter(UpdatesFile.Open(System.IO.FileMode.Append, System.IO.FileAccess.Write))
                      While Enumerator.MoveNext
                        oStream.WriteLine(String.Format("{0}{1}{2}{3}{4}", Enumerator.Current.Value, vbTab, Enumerator.Current.Key.FolderPath, vbTab, Enumerator.Current.Key.ItemId))
                      End While
                    End Using
                  Else
                    ' Without the lock the leftovers cannot be recorded, so a full reindex serves
                    ' as the fallback that loses nothing.
                    Log.WarnFormat("Unable to obtain exclusive access to updates file for {0}; search index will be recreated next time.", MailboxId)
                    MailboxSearch.MarkMailboxForReindex(Postoffice, Mailbox)
                  End If
                End Using
              End If

              'Notify indexing service of index changes.  Data could have already been written at the time of the
              'cancel request, and the service needs to know that this data has changed.
              MailboxSearch.RequestIndexingServiceUpdate(Postoffice, Mailbox, False)
            End If
          End Using
        End Using
        ' Disposed only after the writer and the analyzer have been disposed.
        searchDirectory.Dispose()
      Catch ex As Exception
        ' A writer lock timeout is rethrown with a plainer message; any other exception is
        ' rethrown as it is.
        If ex.Message.StartsWith("Lock obtain timed out") Then
          Throw New Exception("Unable to gain exclusive access to modify the search index (another process may be updating the index).")
        End If
        Throw ex
      End Try
    Else
      ' A missing mailbox directory ends the run before any index file is touched.
      Throw New Exception(String.Format("Mailbox {0} does not exist", MailboxId))
    End If
  End Sub

  ''' <summary>
  ''' Runs one update of this mailbox's index with Optimise always set, and with Verify added when
  ''' VerificationStateManager reports one is due. All exceptions are logged here and not rethrown,
  ''' so the worker completes either way. The log line reports a partial run when cancellation was
  ''' requested.
  ''' </summary>
  Private Sub UpdateIndex()
    Log.InfoFormat("Updating {0}.", MailboxId)

    Try
      Dim oStopwatch As New Stopwatch
      oStopwatch.Start()

      Dim Options As IndexingOptions = IndexingOptions.Optimise

      Dim ShouldVerifyIndex As Boolean = VerificationStateManager.Instance.VerificationDue(MailboxId)
      If ShouldVerifyIndex Then
        Options = Options Or IndexingOptions.Verify
      End If

      'Record the update AFTER checking if a verification is due, otherwise the test will always be negative
      VerificationStateManager.Instance.RecordUpdate(MailboxId, ShouldVerifyIndex)

      UpdateSearchIndex(Options)
      oStopwatch.Stop()

      Dim VerbDescription As String = If(CancellationPending, "Partially completed", "Completed")
      Log.InfoFormat("{0} updating {1} ({2} seconds).", VerbDescription, MailboxId, oStopwatch.Elapsed.TotalSeconds)
    Catch ex As Exception
      Log.ErrorFormat("Failed to update index for {0}: {1}.", MailboxId, ex.Message)
      Log.DebugFormat("Exception updating index for {0}:" & vbCrLf & "{1}.", MailboxId, ex.ToString)
    End Try
  End Sub

#Region " Queue processing worker "

  ''' <summary>
  ''' The worker is identified by its mailbox's string form.
  ''' </summary>
  Public Overrides ReadOnly Property Id As String
    Get
      Return MailboxId.ToString
    End Get
  End Property

  Public Property MailboxId As UserAccountIdentifier
    Get
      Return _MailboxId
    End Get
    Set(value As UserAccountIdentifier)
      _MailboxId = value
    End Set
  End Property

  Public Sub New(MailboxId As UserAccountIdentifier)
    Me.MailboxId = MailboxId
  End Sub

  ''' <summary>
  ''' The event argument is not used; all work goes through UpdateIndex, which checks
  ''' CancellationPending itself.
  ''' </summary>
  Protected Overrides Sub Work(e As System.ComponentModel.DoWorkEventArgs)
    UpdateIndex()
  End Sub

#End Region

End Class
