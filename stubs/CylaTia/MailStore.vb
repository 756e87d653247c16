' Stand-in for the mail server's store (CylaTia): a mailbox is a folder tree under its MAILROOT directory,
' each folder a directory named by its RFC 3501-encoded name. A message is an RFC 822 file "<id>.MAI";
' a Contacts, Calendar or Tasks item is a text file of "PR_NAME: value" lines, named by its id.
Imports System.IO

Namespace CylaTia

  Friend Module MailStore

    ''' <summary>
    ''' The directory of a folder given by its encoded relative path, such as "\Inbox\Work".
    ''' </summary>
    Friend Function FolderDirectory(MailboxDirectory As DirectoryInfo, RelativeFolderPath As String) As DirectoryInfo
      Dim RelativePath As String = RelativeFolderPath.Trim("\"c).Replace("\"c, Path.DirectorySeparatorChar)
      Return New DirectoryInfo(Path.Combine(MailboxDirectory.FullName, RelativePath))
    End Function

    Friend Function FolderDirectory(Postoffice As String, UserName As String, RelativeFolderPath As String) As DirectoryInfo
      Return FolderDirectory(CylaTiaConfiguration.GetMailboxDirectory(Postoffice, UserName), RelativeFolderPath)
    End Function

    ''' <summary>
    ''' The item's property, or an empty string when the item or the property is missing.
    ''' </summary>
    Friend Function ReadProperty(ItemFile As FileInfo, PropertyName As String) As String
      If ItemFile.Exists Then
        For Each Line As String In File.ReadAllLines(ItemFile.FullName)
          If Line.StartsWith(PropertyName & ":") Then Return Line.Substring(PropertyName.Length + 1).Trim()
        Next
      End If
      Return String.Empty
    End Function

    ''' <summary>
    ''' Fills Table with a row per item file of the folder: IdColumn holds the file name, and each
    ''' other column of ColumnsAndProperties (column name, then property name) the property's value.
    ''' </summary>
    Friend Function ListItems(Table As DataTable, Folder As DirectoryInfo, IdColumn As String, ParamArray ColumnsAndProperties As String()) As DataView
      If Not Table.Columns.Contains(IdColumn) Then Table.Columns.Add(IdColumn)
      For Index As Integer = 0 To ColumnsAndProperties.Length - 1 Step 2
        If Not Table.Columns.Contains(ColumnsAndProperties(Index)) Then Table.Columns.Add(ColumnsAndProperties(Index))
      Next
      If Folder.Exists Then
        For Each ItemFile As FileInfo In Folder.GetFiles()
          Dim Row As DataRow = Table.NewRow()
          Row(IdColumn) = ItemFile.Name
          For Index As Integer = 0 To ColumnsAndProperties.Length - 1 Step 2
            Dim Value As String = ReadProperty(ItemFile, ColumnsAndProperties(Index + 1))
            If Value <> String.Empty Then Row(ColumnsAndProperties(Index)) = Value
          Next
          Table.Rows.Add(Row)
        Next
      End If
      Return New DataView(Table)
    End Function

  End Module

End Namespace
