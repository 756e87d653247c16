' Tracks when each mailbox was last verified and last updated, so callers can decide whether
' either action is due. A single lazily loaded instance holds a dictionary keyed by the
' identifier's string form. The dictionary is persisted as XML in the indexing service
' configuration directory. Every read, change and save happens under StateLock. RecordUpdate
' rewrites the whole file after each change, and Load rebuilds the dictionary from that file on
' first access.
Imports System.Xml.Linq
Imports PriraTo.IO

Public Class VerificationStateManager

    Private Shared _Instance As VerificationStateManager = Nothing
    ' The service's workers and polling threads call in at once: this lock lets one at a time
    ' load, read or record the state.
    Private Shared ReadOnly StateLock As New Object
    ''' <summary>
    ''' Load runs only once, on the first access. Later changes reach the file only through Save.
    ''' </summary>
    Public Shared ReadOnly Property Instance As VerificationStateManager
        Get
            ' Singleton
            SyncLock StateLock
                If _Instance Is Nothing Then
                    _Instance = Load()
                End If
                Return _Instance
            End SyncLock
        End Get
    End Property

    Public Function VerificationDue(ByVal MailboxId As Core.UserAccountIdentifier) As Boolean
        ' A mailbox with no recorded state counts as due.
        Dim bResult As Boolean = True
        Dim vs As VerificationState = Nothing
        SyncLock StateLock
            If Mailboxes.TryGetValue(MailboxId.ToString, vs) Then
                ' The comparison is strictly greater. With the default 10 days, a mailbox verified
                ' 11 days ago is due, while one verified exactly 10 days ago is not.
                bResult = DateTime.Now - vs.LastVerificationTime > VerificationFrequency
            End If
        End SyncLock
        Return bResult
    End Function

    Public Function UpdateDue(ByVal MailboxId As Core.UserAccountIdentifier) As Boolean
        Dim bResult As Boolean = True
        Dim vs As VerificationState = Nothing
        SyncLock StateLock
            If Mailboxes.TryGetValue(MailboxId.ToString, vs) Then
                ' With the default of 5 minutes, a mailbox last updated 6 minutes ago is due.
                bResult = DateTime.Now - vs.LastUpdateTime > UpdateFrequency
            End If
        End SyncLock
        Return bResult
    End Function

    Public Sub RecordUpdate(ByVal MailboxId As Core.UserAccountIdentifier, ByVal Verified As Boolean)
        Dim vs As VerificationState = Nothing
        SyncLock StateLock
            ' A mailbox seen for the first time gets a new state here, with its
            ' LastVerificationTime left at MinValue unless Verified is True.
            If Not Mailboxes.TryGetValue(MailboxId.ToString, vs) Then
                vs = New VerificationState(MailboxId)
                Mailboxes.Add(MailboxId.ToString, vs)
            End If
            vs.LastUpdateTime = DateTime.Now
            If Verified Then vs.LastVerificationTime = DateTime.Now
            ' Saving inside the lock keeps file writes from overlapping.
            Save()
        End SyncLock
    End Sub

    Private Shared Function Load() As VerificationStateManager
        Dim Result As New VerificationStateManager
        If StorageFile.Exists Then
            Try
                Using sReader As New System.IO.StreamReader(StorageFile.OpenRead)
                    Dim xDoc As XDocument = XDocument.Load(sReader)
                    ' A record with a duplicate mailbox key makes Add throw. The empty Catch then
                    ' keeps only the records loaded before it.
                    For Each eRecord As XElement In xDoc...<Mailbox>
                        Dim State As New VerificationState(New Core.UserAccountIdentifier(eRecord.@Mailbox, eRecord.@Postoffice))
                        ' Unparsable or missing times become MinValue, which makes that mailbox
                        ' due at once.
                        If Not DateTime.TryParse(eRecord.@LastVerificationTime, State.LastVerificationTime) Then State.LastVerificationTime = DateTime.MinValue
                        If Not DateTime.TryParse(eRecord.@LastUpdateTime, State.LastUpdateTime) Then State.LastUpdateTime = DateTime.MinValue
                        Result.Mailboxes.Add(State.MailboxId.ToString, State)
                    Next
                End Using
            Catch ex As Exception
            End Try
        End If
        Return Result
    End Function

    Private Sub Save()
        Dim eSettings As XElement = <VerificationState></VerificationState>
        For Each oState As VerificationState In Mailboxes.Values
            ' The dictionary's values are written in full each time, replacing the previous file
            ' contents.
            eSettings.Add(<Mailbox Postoffice=<%= oState.MailboxId.PostofficeName %>
                                  Mailbox=<%= oState.MailboxId.Username %>
                                  LastVerificationTime=<%= oState.LastVerificationTime %>
                                  LastUpdateTime=<%= oState.LastUpdateTime %>/>)
        Next
        Try
            ' A failed write is ignored, so the in-memory state stays current while the file lags
            ' behind.
            System.IO.File.WriteAllText(StorageFile.FullName, eSettings.ToString)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared ReadOnly Property VerificationFrequency As TimeSpan
        Get
            ' Read as seconds, defaulting to 10 days (864000 seconds).
            Return TimeSpan.FromSeconds(CType(CylaTiaRegistry.GetValue("Services\Indexing",
                                                                            "Verification Frequency",
                                                                            TimeSpan.FromDays(10).TotalSeconds),
                                                                      Double))
        End Get
    End Property

    Public Shared ReadOnly Property UpdateFrequency As TimeSpan
        Get
            ' Read as seconds, defaulting to 5 minutes (300 seconds).
            Return TimeSpan.FromSeconds(CType(CylaTiaRegistry.GetValue("Services\Indexing",
                                                                            "Update Frequency",
                                                                            TimeSpan.FromMinutes(5).TotalSeconds),
                                                                      Double))
        End Get
    End Property

    Private ReadOnly Property Mailboxes As Dictionary(Of String, VerificationState) = New Dictionary(Of String, VerificationState)
    Private Shared _StorageFile As System.IO.FileInfo
    Private Shared ReadOnly Property StorageFile As System.IO.FileInfo
        Get
            If _StorageFile Is Nothing Then _StorageFile = MailboxSearch.IndexingServiceConfigurationDirectory.GetFile("VerificationState.xml")
            ' FileInfo caches its attributes, so Refresh makes Exists reflect the disk at each
            ' access.
            _StorageFile.Refresh()
            Return _StorageFile
        End Get
    End Property

    ''' <summary>
    ''' Private so that instances come only from Load through Instance.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
