Imports System.IO
Imports CylaTia.Core
Imports CylaTia.MailboxSearching
Imports Xunit

''' <summary>
''' Checks the shared VerificationStateManager singleton, which keeps per-mailbox state in a file.
''' </summary>
Public Class VerificationStateTests
  Implements IDisposable

  <Fact>
  Public Sub UpdatesAndVerificationsAreDueUntilRecordedAndKept()
    ' A new name each run, since the state file outlives the run.
    Dim Mailbox As New UserAccountIdentifier(Guid.NewGuid().ToString("N"), TestMail.Postoffice)
    Dim States As VerificationStateManager = VerificationStateManager.Instance
    ' A mailbox never recorded is due for both an update and a verification.
    Assert.True(States.UpdateDue(Mailbox))
    Assert.True(States.VerificationDue(Mailbox))
    ' Recording with False clears only the update; recording with True clears the verification
    ' too.
    States.RecordUpdate(Mailbox, False)
    Assert.False(States.UpdateDue(Mailbox))
    Assert.True(States.VerificationDue(Mailbox))
    States.RecordUpdate(Mailbox, True)
    Assert.False(States.VerificationDue(Mailbox))
    ' An update frequency of 0 makes an update due again immediately after it was recorded.
    TestMail.SetSetting("Update Frequency", 0)
    Assert.True(States.UpdateDue(Mailbox))
    Dim StateFile As String = Path.Combine(MailboxSearch.IndexingServiceConfigurationDirectory.FullName, "VerificationState.xml")
    ' The state is written to VerificationState.xml, which names the mailbox's username.
    Assert.Contains(String.Format("Mailbox=""{0}""", Mailbox.Username), File.ReadAllText(StateFile))
  End Sub

  <Fact>
  Public Sub UpdatesRecordedFromSeveralThreadsAtOnceAreAllKept()
    ' Eight batches of 50 fresh mailboxes, 400 in all, one batch per task.
    Dim Mailboxes As UserAccountIdentifier()() = Enumerable.Range(0, 8).Select(
      Function(T) Enumerable.Range(0, 50).Select(
        Function(N) New UserAccountIdentifier(Guid.NewGuid().ToString("N"), TestMail.Postoffice)).ToArray()).ToArray()
    Dim Workers As Threading.Tasks.Task() = Mailboxes.Select(
      Function(Batch) Threading.Tasks.Task.Run(
        Sub()
          For Each Mailbox As UserAccountIdentifier In Batch
            VerificationStateManager.Instance.RecordUpdate(Mailbox, False)
          Next
        End Sub)).ToArray()
    Threading.Tasks.Task.WaitAll(Workers)
    ' If any concurrent RecordUpdate were lost, that mailbox would still be due.
    Assert.DoesNotContain(Mailboxes.SelectMany(Function(Batch) Batch), Function(Mailbox) VerificationStateManager.Instance.UpdateDue(Mailbox))
  End Sub

  ''' <summary>
  ''' Removes the Update Frequency value set by the first test.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    TestMail.ClearSettings()
  End Sub

End Class
