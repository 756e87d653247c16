''' <summary>
''' Provides a standardised way of identifying
''' an item in a mailbox.
''' </summary>
Public Class MailboxItemId

    ' This class needs to be immutable so that it
    ' can be safely used as a dictionary key.

    ''' <summary>
    ''' The system path of the folder that the conversation is located within
    ''' </summary>
    Public ReadOnly Property FolderPath As String

    ' Used for display purposes, not for storage
    Public ReadOnly Property FolderPathDisplay As String
        Get
            Return Mailbox.RFC3501_DecodeMailbox(Me.FolderPath)
        End Get
    End Property

    Public ReadOnly Property ItemId As String

    Public ReadOnly Property Subject As String
    Public ReadOnly Property ToRecipients As String
    Public ReadOnly Property FromRecipients As String
    Public ReadOnly Property Received As DateTime
    Public ReadOnly Property HasAttachments As Boolean
    Public ReadOnly Property Size As Long

    ''' <summary>
    ''' Two items are equal when FolderPath and ItemId match, whatever the other properties
    ''' hold. For example, FolderPath "INBOX" and ItemId "42" give the key "INBOX\42".
    ''' String.Format writes Nothing as an empty string, so a Nothing part and an empty part
    ''' give the same key.
    ''' </summary>
    Private ReadOnly Property Key As String
        Get
            Return String.Format("{0}\{1}",
                                 Me.FolderPath,
                                 Me.ItemId)
        End Get
    End Property

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim oOther As MailboxItemId = TryCast(obj, MailboxItemId)
        If oOther Is Nothing OrElse Not Me.Key.Equals(oOther.Key) Then
            Return False
        End If
        Return True
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Key.GetHashCode()
    End Function

    ''' <summary>
    ''' Leaves the message details at their defaults. Equality and hashing are unaffected, so
    ''' this form works as a lookup key.
    ''' </summary>
    Public Sub New(ByVal sFolderPath As String, ByVal sItemId As String)
        Me.FolderPath = sFolderPath
        Me.ItemId = sItemId
    End Sub

    Public Sub New(ByVal sFolderPath As String, _
                   ByVal sItemId As String, _
                   ByVal Received As DateTime, _
                   Optional ByVal sSubject As String = "", _
                   Optional ByVal sToRecipients As String = "", _
                   Optional ByVal sFromRecipients As String = "", _
                   Optional ByVal bHasAttachments As Boolean = False, _
                   Optional ByVal Size As Long = 0)
        Me.FolderPath = sFolderPath
        Me.ItemId = sItemId
        Me.Subject = sSubject
        Me.ToRecipients = sToRecipients
        Me.FromRecipients = sFromRecipients
        Me.Received = Received
        Me.HasAttachments = bHasAttachments
        Me.Size = Size
    End Sub

End Class
