' Stand-in for the maker's utility library (PriraTo.TransferEncoding): RFC 2047 header decoding through MimeKit.
Imports MimeKit.Utils

Namespace PriraTo

  Public Module TransferEncoding

    ''' <summary>
    ''' Decodes the RFC 2047 encoded words in Text; the rest is read in Charset.
    ''' </summary>
    Public Function DecodeMIMEHeader(Text As String, Charset As String) As String
      Dim Encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(Charset)
      Return Rfc2047.DecodeText(New MimeKit.ParserOptions With {.CharsetEncoding = Encoding}, Encoding.GetBytes(Text))
    End Function

  End Module

End Namespace
