' Runs two request processors side by side, one built for initialisation requests and one for
' update requests, and starts and stops them as a pair. Each processor holds a reference back to
' this manager and calls OperationIsBeingProcessed, so a mailbox already being indexed by either
' processor is not picked up again. A shared timestamp, used by both processors, limits forced
' garbage collections to at most one per configured period. InitialiseLogging sets log4net global
' properties and then loads and watches the logging configuration file.
Imports System.IO
Imports PriraTo.IO
Imports PriraTo.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports log4net
Imports log4net.Config
Imports CylaTia

Public Class IndexingManager

    Private InitialisationProcessor As IndexingRequestsProcessor
    Private UpdateProcessor As IndexingRequestsProcessor

    Private _Log As ILog
    '''<summary>
    '''Gets the period between garbage collections (e.g. so Lucene.Net can release unused memory).
    '''</summary>
    Private Shared ReadOnly Property GarbageCollectionFrequency() As TimeSpan
        Get
            ' The registry value is in seconds and is looked up on every access, defaulting to 300
            ' (five minutes).
            Return TimeSpan.FromSeconds(CDbl(CylaTiaRegistry.GetValue("Services\Indexing", "Garbage Collection Frequency", TimeSpan.FromMinutes(5).TotalSeconds)))
        End Get
    End Property

    '''<summary>
    '''Gets the time since the last garbage collection.
    '''</summary>
    Private Shared ReadOnly Property TimeSinceLastGarbageCollection() As TimeSpan
        Get
            Return DateTime.Now - LastGarbageCollectionTime
        End Get
    End Property

    ''' <summary>
    ''' Shared by both processors; because it starts at the time the class is first used, the first
    ''' collection cannot happen until a full period after that.
    ''' </summary>
    Private Shared _LastGarbageCollectionTime As DateTime = DateTime.Now
    '''<summary>
    '''Gets or sets the time of last garbage collection.
    '''</summary>
    Private Shared Property LastGarbageCollectionTime() As DateTime
        Get
            Return _LastGarbageCollectionTime
        End Get
        Set(ByVal value As DateTime)
            _LastGarbageCollectionTime = value
        End Set
    End Property

    Public Shared Sub InitialiseLogging(Optional ByVal ConfigFile As FileInfo = Nothing)
        'Point the location of the logs at the CylaTia logging directory.
        GlobalContext.Properties("LoggingDirectory") = CylaTiaConfiguration.LoggingDirectory.GetSubdirectory("MailboxSearchIndexing", False).FullName
        GlobalContext.Properties("ProcessName") = System.Diagnostics.Process.GetCurrentProcess.ProcessName()
        If ConfigFile Is Nothing Then
            ConfigFile = MailboxSearch.IndexingServiceConfigurationDirectory.GetFile("Logging.xml")
        End If
        ' ConfigureAndWatch also re-applies the configuration whenever the file changes.
        XmlConfigurator.ConfigureAndWatch(ConfigFile)
    End Sub

    Public Sub New()
        ' Passing this manager lets each processor ask whether either processor is already
        ' handling an operation.
        Me.InitialisationProcessor = New IndexingRequestsProcessor(Me, True)
        Me.UpdateProcessor = New IndexingRequestsProcessor(Me, False)
    End Sub

    Public Sub StartProcessing(Optional ByVal bProcessImmediately As Boolean = True)
        Log.Info("CylaTia Mailbox Search Indexing Service starting.")
        Me.InitialisationProcessor.StartProcessing(bProcessImmediately)
        Log.Info("Started the initialisation processor.")
        Me.UpdateProcessor.StartProcessing(bProcessImmediately)
        Log.Info("Started the update processor.")
    End Sub

    Public Sub StopProcessing()
        Log.Info("CylaTia Mailbox Search Indexing Service stopping.")
        Me.InitialisationProcessor.StopProcessing()
        Me.UpdateProcessor.StopProcessing()
    End Sub

    Public Function OperationIsBeingProcessed(ByVal Operation As IndexUpdater) As Boolean
        ' Checks both processors, so the answer covers initialisation and update work alike.
        Return (Me.InitialisationProcessor.OperationIsBeingProcessed(Operation) OrElse Me.UpdateProcessor.OperationIsBeingProcessed(Operation))
    End Function

    '''<summary>
    '''Collects garbage in order to release unused memory (in conjunction with Lucene.Net).
    '''</summary>
    Public Shared Function RequestGarbageCollectionIfDue() As Boolean
        Dim bCollected As Boolean = False
        ' The comparison is strict: with the default 300 seconds, a call at 299 seconds returns
        ' False, while a call at 301 seconds resets the timestamp, collects and returns True.
        If (TimeSinceLastGarbageCollection > GarbageCollectionFrequency) Then
            LastGarbageCollectionTime = DateTime.Now
            System.GC.Collect()
            bCollected = True
        End If
        Return bCollected
    End Function

    Private ReadOnly Property Log() As ILog
        Get
            ' The logger is created on first use and cached.
            If (Me._Log Is Nothing) Then Me._Log = log4net.LogManager.GetLogger(Me.GetType)
            Return Me._Log
        End Get
    End Property

End Class
