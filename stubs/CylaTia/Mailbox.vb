' Stand-in for the mail server's folder names (CylaTia): IMAP modified UTF-7 (RFC 3501, 5.1.3).
Imports System.Text

Namespace CylaTia

  Public Class Mailbox

    ''' <summary>
    ''' "&amp;-" is "&amp;"; "&amp;...-" is modified base64 (with "," for "/") of UTF-16BE text.
    ''' </summary>
    Public Shared Function RFC3501_DecodeMailbox(Text As String) As String
      Dim Result As New StringBuilder
      Dim Position As Integer = 0
      While Position < Text.Length
        Dim Shift As Integer = Text.IndexOf("&"c, Position)
        Dim ShiftEnd As Integer = If(Shift < 0, -1, Text.IndexOf("-"c, Shift))
        If ShiftEnd < 0 Then
          Result.Append(Text.Substring(Position))
          Exit While
        End If
        Result.Append(Text, Position, Shift - Position)
        Dim Encoded As String = Text.Substring(Shift + 1, ShiftEnd - Shift - 1).Replace(","c, "/"c)
        If Encoded.Length = 0 Then
          Result.Append("&"c)
        Else
          Encoded = Encoded.PadRight(Encoded.Length + (4 - Encoded.Length Mod 4) Mod 4, "="c)
          Result.Append(Encoding.BigEndianUnicode.GetString(Convert.FromBase64String(Encoded)))
        End If
        Position = ShiftEnd + 1
      End While
      Return Result.ToString()
    End Function

  End Class

End Namespace
