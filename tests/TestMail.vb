Imports System.IO
Imports CylaTia
Imports CylaTia.MailboxSearching
Imports Microsoft.Win32

' The tests share the program's folders, settings and singletons, so they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Mailboxes written by the tests in the postoffice "testpo", and the indexing settings they change.
''' </summary>
Public Module TestMail

  Public Const Postoffice As String = "testpo"
  Private ReadOnly SettingsSet As New List(Of String)

  ''' <summary>
  ''' A mailbox without an index, holding messages 1.MAI to Count.MAI in \Inbox; the body of
  ''' message N holds "common" and "wordN".
  ''' </summary>
  Public Sub NewMailbox(Mailbox As String, Count As Integer)
    MailboxSearch.DeleteSearchIndex(Postoffice, Mailbox)
    Dim MailboxDirectory As DirectoryInfo = CylaTiaConfiguration.GetMailboxDirectory(Postoffice, Mailbox)
    If MailboxDirectory.Exists Then MailboxDirectory.Delete(True)
    For N As Integer = 1 To Count
      WriteMessage(Mailbox, N)
    Next
  End Sub

  Public Sub WriteMessage(Mailbox As String, N As Integer)
    Dim Inbox As DirectoryInfo = CylaTiaConfiguration.GetMailboxDirectory(Postoffice, Mailbox).CreateSubdirectory("Inbox")
    File.WriteAllText(Path.Combine(Inbox.FullName, N & ".MAI"),
                      String.Format("From: a@b.example{0}Subject: Message {1}{0}Date: {2:R}{0}{0}common word{1}{0}",
                                    vbCrLf, N, New DateTime(2026, 1, 1).AddDays(N)))
  End Sub

  Public Sub DeleteMessage(Mailbox As String, N As Integer)
    File.Delete(Path.Combine(CylaTiaConfiguration.GetMailboxDirectory(Postoffice, Mailbox).FullName, "Inbox", N & ".MAI"))
  End Sub

  ''' <summary>
  ''' The ids of the items whose body or subject matches Text, in order.
  ''' </summary>
  Public Function Found(Mailbox As String, Text As String) As String()
    Return MailboxSearch.SearchMailbox(Postoffice, Mailbox, "Body" & vbTab & "Subject", Text) _
      .Select(Function(Item) Item.ItemId).OrderBy(Function(Id) Id).ToArray()
  End Function

  Public Function Record(ItemType As String, Operation As String, ItemId As String) As String
    Return String.Join(vbTab, ItemType, Operation, "\Inbox", ItemId)
  End Function

  Public Sub WriteUpdates(Mailbox As String, ParamArray Lines As String())
    File.WriteAllLines(MailboxSearch.GetUpdatesFile(Postoffice, Mailbox).FullName, Lines)
  End Sub

  Public Sub SetSetting(Name As String, Value As Integer)
    Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\Mail\Services\Indexing", Name, Value)
    SettingsSet.Add(Name)
  End Sub

  Public Sub ClearSettings()
    Using Key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\CylaTia\Mail\Services\Indexing", True)
      For Each Name As String In SettingsSet
        Key.DeleteValue(Name, False)
      Next
    End Using
    SettingsSet.Clear()
  End Sub

  Public Sub WaitUntil(Condition As Func(Of Boolean), Optional Seconds As Integer = 30)
    Dim GiveUpTime As DateTime = DateTime.Now.AddSeconds(Seconds)
    While Not Condition()
      If DateTime.Now > GiveUpTime Then Throw New TimeoutException()
      Threading.Thread.Sleep(100)
    End While
  End Sub

End Module
