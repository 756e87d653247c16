' Supplies queued work for one kind of indexing request. GetNextOperation scans the request
' directory for *.upd files and parses each file name into an account. It hands back an
' IndexUpdater for the first account whose update is due and that neither of the owning manager's
' processors is already handling, deleting that account's request file. The constructor's
' Initialisation flag picks the request directory, the registry concurrency setting and the
' wording of log messages.
Imports System.IO
Imports System.Text.RegularExpressions
Imports PriraTo.Threading
Imports System.Xml.Serialization
Imports log4net
Imports log4net.Config
Imports CylaTia

Public Class IndexingRequestsProcessor
    Inherits QueueProcessingManager

    ''' <summary>
    ''' Either "initialisation" or "update"; used only in log text.
    ''' </summary>
    Private RequestType As String

    Private _IndexingRequestsDirectory As DirectoryInfo
    Public ReadOnly Property IndexingRequestsDirectory() As DirectoryInfo
        Get
            Return Me._IndexingRequestsDirectory
        End Get
    End Property

    Private IndexingManager As IndexingManager

    Private _Log As ILog

    Protected Overrides Function GetNextOperation() As QueueProcessingWorker
        Dim NextIndexUpdate As IndexUpdater = Nothing
        Try
            ' Refresh makes Exists reflect the current state of the disk rather than cached
            ' information.
            Me.IndexingRequestsDirectory.Refresh()
            If (Me.IndexingRequestsDirectory.Exists) Then
                Dim IndexingRequests As FileInfo() = Me.IndexingRequestsDirectory.GetFiles("*.upd")
                ' Polls that find files log at Info, while empty polls log only at Debug.
                If (IndexingRequests.Length > 0) Then
                    Log.InfoFormat("{0} pending index {1}s.", IndexingRequests.Length, Me.RequestType)
                Else
                    Log.DebugFormat("{0} pending index {1}s.", IndexingRequests.Length, Me.RequestType)
                End If

                For Each IndexingRequest As FileInfo In IndexingRequests
                    Dim IndexingRequestParts As Match = Regex.Match(IndexingRequest.Name, "^([^@]+)@(.+)\.upd$")
                    If (IndexingRequestParts.Success) Then
                        Log.DebugFormat("Found index {0} request: {1}.", Me.RequestType, IndexingRequest.Name)
                        Dim AccountToIndex As New UserAccountIdentifier(IndexingRequestParts.Groups(1).Value, IndexingRequestParts.Groups(2).Value)

                        If (Not VerificationStateManager.Instance.UpdateDue(AccountToIndex)) Then
                            Log.DebugFormat("Skipping index {0} request for {1} because the mailbox search index was recently updated.", Me.RequestType, IndexingRequest.Name)
                        Else
                            NextIndexUpdate = New IndexUpdater(AccountToIndex)
                            ' If the account is busy, the candidate is discarded and its file left
                            ' in place, so the loop moves on and a later poll can retry it.
                            If (Me.IndexingManager.OperationIsBeingProcessed(NextIndexUpdate)) Then
                                NextIndexUpdate = Nothing
                                Log.DebugFormat("Skipping index {0} request for {1} because the mailbox search index is currently being updated.", Me.RequestType, IndexingRequest.Name)
                            Else
                                Try
                                    ' A failed delete is only logged and the operation is still
                                    ' returned, so the file can be found again on a later poll.
                                    IndexingRequest.Delete()
                                Catch ex As Exception
                                    Log.WarnFormat("Unable to delete index {0} request file: {1}. Exception: {2}", Me.RequestType, IndexingRequest.Name, ex.Message)
                                End Try
                                ' The garbage collection check runs only when an operation is
                                ' about to be handed out.
                                Dim GarbageCollectionRequested As Boolean = IndexingManager.RequestGarbageCollectionIfDue()
                                If (GarbageCollectionRequested) Then Log.Debug("CylaTia Mailbox Search Indexing Service discarded unused memory objects.")
                                ' At most one operation is returned per call; any remaining files
                                ' wait for the next poll.
                                Exit For
                            End If
                        End If
                    Else
                        Log.WarnFormat("Ignoring file: {0}.", IndexingRequest.Name)
                    End If
                Next
            Else
                Log.InfoFormat("No pending index {0}s (requests directory does not exist: {1}).", Me.RequestType, Me.IndexingRequestsDirectory.FullName)
            End If
        Catch ex As Exception
            Log.ErrorFormat("Encountered a problem while attempting to find an index {0} request: {1}", Me.RequestType, ex.Message)
            Log.DebugFormat("Encountered an exception while attempting to find an index {0} request:" & vbCrLf & "{1}", Me.RequestType, ex.ToString)
            ' Any failure, including an unreadable directory, results in no operation for this
            ' poll rather than an exception.
            NextIndexUpdate = Nothing
        End Try
        ' Nothing means no eligible request was found on this poll.
        Return NextIndexUpdate
    End Function

    Public Sub New(ByVal IndexingManager As IndexingManager, ByVal Initialisation As Boolean)
        Me.IndexingManager = IndexingManager
        Me.RequestType = If(Initialisation, "initialisation", "update")
        Me._IndexingRequestsDirectory = MailboxSearch.GetIndexingRequestsDirectory(Initialisation, True)
        ' Reads "Initialisation Concurrency Limit" or "Update Concurrency Limit", defaulting to 2.
        Me.ConcurrencyLimit = CInt(CylaTiaRegistry.GetValue("Services\Indexing", String.Format("{0} Concurrency Limit", If(Initialisation, "Initialisation", "Update")), 2))
        Log.DebugFormat("Initialising processor for index {0} requests in {1}. Concurrency limit is {2}.", Me.RequestType, Me.IndexingRequestsDirectory.FullName, Me.ConcurrencyLimit)
    End Sub

    Private ReadOnly Property Log() As ILog
        Get
            ' The logger is created on first use and cached.
            If (Me._Log Is Nothing) Then Me._Log = log4net.LogManager.GetLogger(Me.GetType)
            Return Me._Log
        End Get
    End Property

End Class
