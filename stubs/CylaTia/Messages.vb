' Stand-in for the mail server's messages (CylaTia.Messages): "<id>.MAI" files of a folder in the store
' described in MailStore.vb, parsed with MimeKit.
Imports System.IO
Imports MimeKit

Namespace CylaTia.Messages

  Public Class MailMessages

    Public Property Postoffice As String
    Public Property UserName As String
    Public Property RelativeFolderPath As String

    ''' <summary>
    ''' A row per file of the folder; the stand-in neither filters nor sorts. RECEIVED is empty
    ''' when the Date header is missing or not a date.
    ''' </summary>
    Public Function ListMessages(Filter As String, SortOrder As String) As DataView
      Dim Table As New DataTable("Messages")
      For Each ColumnName As String In {"MessageId", "RECEIVED", "Subject", "To", "From", "Attachments"}
        Table.Columns.Add(ColumnName)
      Next
      Dim Folder As DirectoryInfo = MailStore.FolderDirectory(Postoffice, UserName, RelativeFolderPath)
      If Folder.Exists Then
        For Each MessageFile As FileInfo In Folder.GetFiles()
          Dim Message As MimeMessage = MimeMessage.Load(MessageFile.FullName)
          Dim DateHeader As String = Message.Headers(HeaderId.Date)
          Dim Received As DateTimeOffset
          Table.Rows.Add(MessageFile.Name,
                         If(String.IsNullOrEmpty(DateHeader) OrElse Not Utils.DateUtils.TryParse(DateHeader, Received), String.Empty, modTime.ConvertMimeDateToUTDate(DateHeader)),
                         Message.Subject, Message.To.ToString(), Message.From.ToString(),
                         If(Message.Attachments.Any(), "1", "0"))
        Next
      End If
      Return New DataView(Table)
    End Function

  End Class

  Public Class MailMessage

    Public Property Postoffice As String
    Public Property UserName As String
    Public Property MessageID As String
    Public Property RelativeFolderPath As String
    Public Property MarkAsRead As Integer

    Public Property Subject As String
    Public Property FromRecipients As String
    Public Property ToRecipients As String
    ''' <summary>The Date header as written in the message.</summary>
    Public Property MessageDate As String
    Public Property Body As String
    Public Property Size As Long
    Public Property Attachment As Boolean

    Private Message As MimeMessage

    ''' <summary>
    ''' Reads the message; False when its file is missing. The stand-in always reads every part.
    ''' </summary>
    Public Function GetMessage(ReadHeaders As Boolean, ReadRecipients As Boolean, ReadHtmlBody As Boolean, ReadTextBody As Boolean,
                               ReadDate As Boolean, ReadSize As Boolean, ReadAttachments As Boolean, Charset As String) As Boolean
      Dim MessageFile As New FileInfo(Path.Combine(MailStore.FolderDirectory(Postoffice, UserName, RelativeFolderPath).FullName, MessageID))
      If Not MessageFile.Exists Then Return False
      Message = MimeMessage.Load(MessageFile.FullName)
      Subject = Message.Subject
      FromRecipients = Message.From.ToString()
      ToRecipients = Message.To.ToString()
      MessageDate = Message.Headers(HeaderId.Date)
      Body = If(Message.TextBody, String.Empty)
      Size = MessageFile.Length
      Attachment = Message.Attachments.Any()
      Return True
    End Function

    ''' <summary>
    ''' A row per attachment of the message read by GetMessage.
    ''' </summary>
    Public Function GetAttachments(IncludeAttachments As Boolean, IncludeContent As Boolean) As DataSet
      Dim Table As New DataTable("Attachments")
      Table.Columns.Add("ContentDepositionFileName")
      For Each Part As MimeEntity In Message.Attachments
        Table.Rows.Add(If(Part.ContentDisposition?.FileName, Part.ContentType.Name))
      Next
      Dim Result As New DataSet
      Result.Tables.Add(Table)
      Return Result
    End Function

  End Class

End Namespace
