' Stand-in for the mail server's folder list (CylaTia), read from the store described in MailStore.vb.
Imports System.IO

Namespace CylaTia

  Public Class MailFolders

    Private LastMailboxDirectory As DirectoryInfo

    ''' <summary>
    ''' A table of the folders below ParentFolder, all levels down when Recursive is True.
    ''' </summary>
    Public Function GetFolders(Postoffice As String, UserName As String, ParentFolder As String, Delimiter As String, Recursive As Boolean) As DataSet
      Dim Table As New DataTable("Folders")
      For Each ColumnName As String In {"FolderName", "FolderNameEncoded", "FolderParentRelativePath", "FolderParentRelativePathEncoded"}
        Table.Columns.Add(ColumnName)
      Next
      Table.Columns.Add("NumMessages", GetType(Integer))
      LastMailboxDirectory = CylaTiaConfiguration.GetMailboxDirectory(Postoffice, UserName)
      Dim Parent As DirectoryInfo = MailStore.FolderDirectory(LastMailboxDirectory, ParentFolder)
      If Parent.Exists Then AddFolders(Table, Parent, Delimiter & ParentFolder.Trim("\"c), Delimiter, Recursive)
      Dim Result As New DataSet
      Result.Tables.Add(Table)
      Return Result
    End Function

    Private Sub AddFolders(Table As DataTable, Parent As DirectoryInfo, ParentPathEncoded As String, Delimiter As String, Recursive As Boolean)
      If Not ParentPathEncoded.EndsWith(Delimiter) Then ParentPathEncoded &= Delimiter
      For Each Folder As DirectoryInfo In Parent.GetDirectories()
        Table.Rows.Add(Mailbox.RFC3501_DecodeMailbox(Folder.Name), Folder.Name,
                       Mailbox.RFC3501_DecodeMailbox(ParentPathEncoded), ParentPathEncoded, Folder.GetFiles().Length)
        If Recursive Then AddFolders(Table, Folder, ParentPathEncoded & Folder.Name, Delimiter, Recursive)
      Next
    End Sub

    ''' <summary>
    ''' Whether the folder exists in the mailbox that GetFolders last listed.
    ''' </summary>
    Public Function IsFolderAvailable(RelativeFolderPath As String) As Boolean
      Return LastMailboxDirectory IsNot Nothing AndAlso MailStore.FolderDirectory(LastMailboxDirectory, RelativeFolderPath).Exists
    End Function

  End Class

End Namespace
