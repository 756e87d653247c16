' Stand-in for the mail server's Contacts, Calendar and Tasks items (CylaTia): item files of
' "PR_NAME: value" lines in the store described in MailStore.vb.
Imports System.IO

Namespace CylaTia.MailboxContact

  Public Class ContactsEx

    Public Property Postoffice As String
    Public Property UserName As String
    Public Property RelativeFolderPath As String

    ''' <summary>
    ''' IncludeDistributionLists is ignored.
    ''' </summary>
    Public Function ListContacts(IncludeDistributionLists As Boolean) As DataView
      Return MailStore.ListItems(New DataTable("Contacts"), MailStore.FolderDirectory(Postoffice, UserName, RelativeFolderPath),
                                 "MessageId", "FullName", "PR_DISPLAY_NAME", "Email", "PR_EMAIL_ADDRESS")
    End Function

  End Class

End Namespace

Namespace CylaTia.MailboxAppointment

  Public Class AppointmentItems

    Public Property Postoffice As String
    Public Property Mailbox As String

    Public Sub AddColumnsMessagesTable(Table As DataTable)
      Table.Columns.Add("MessageID")
      Table.Columns.Add("StartDate", GetType(Date))
      Table.Columns.Add("Subject")
    End Sub

    ''' <summary>
    ''' Fills the view's table with the appointments of \Calendar; the stand-in applies no range.
    ''' </summary>
    Public Sub ListAppointmentsEx(View As DataView, Postoffice As String, Mailbox As String, ItemStart As Integer, ItemCount As Integer,
                                  FromDate As Date, Recurrence As Integer, RangeStart As Date, RangeEnd As Date)
      ' Uses the parameters, not the properties, and ignores ItemStart, ItemCount, FromDate,
      ' Recurrence and the range dates.
      MailStore.ListItems(View.Table, MailStore.FolderDirectory(Postoffice, Mailbox, "\Calendar"),
                          "MessageID", "StartDate", "PR_START_DATE", "Subject", "PR_SUBJECT")
    End Sub

  End Class

End Namespace

Namespace CylaTia.MailboxTaskList

  Public Class TaskList

    Public Property Postoffice As String
    Public Property UserName As String
    Public Property RelativeFolderPath As String
    Public Property IndexResult As Boolean

    ''' <summary>
    ''' Filter is ignored.
    ''' </summary>
    Public Function ListTasks(Filter As Integer) As DataView
      Dim Folder As DirectoryInfo = MailStore.FolderDirectory(Postoffice, UserName, RelativeFolderPath)
      ' IndexResult only records whether the folder's directory exists.
      IndexResult = Folder.Exists
      Return MailStore.ListItems(New DataTable("Tasks"), Folder, "MessageID", "DueDate", "PR_BNP_DueDate", "Subject", "PR_SUBJECT")
    End Function

  End Class

End Namespace

Namespace CylaTia

  Public Class StoreItem

    Public Property Postoffice As String
    Public Property Mailbox As String
    Public Property Folder As String
    ''' <summary>
    ''' MessageClass is never read.
    ''' </summary>
    Public Property MessageClass As Integer

    Private ReadOnly Property FolderDirectory As DirectoryInfo
      Get
        Return MailStore.FolderDirectory(Postoffice, Mailbox, Folder)
      End Get
    End Property

    ''' <summary>
    ''' Mode is ignored.
    ''' </summary>
    Public Function OpenFolder(Mode As Integer) As Boolean
      Return FolderDirectory.Exists
    End Function

    Public Function SelectItem(ItemId As String) As Boolean
      Return File.Exists(Path.Combine(FolderDirectory.FullName, ItemId))
    End Function

    Public Function GetProperty(ItemId As String, PropertyName As String) As Object
      Return MailStore.ReadProperty(New FileInfo(Path.Combine(FolderDirectory.FullName, ItemId)), PropertyName)
    End Function

  End Class

End Namespace
