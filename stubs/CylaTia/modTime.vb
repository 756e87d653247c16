' Stand-in for the mail server's date helpers (CylaTia): dates kept as UTC text "yyyy-MM-dd HH:mm:ss".
Imports System.Globalization

Namespace CylaTia

  Public Module modTime

    Private Const UTDateFormat As String = "yyyy-MM-dd HH:mm:ss"

    ''' <summary>
    ''' An RFC 2822 date as UTC text; throws when it is not a date.
    ''' </summary>
    Public Function ConvertMimeDateToUTDate(MimeDate As String) As String
      Dim Value As DateTimeOffset
      If Not MimeKit.Utils.DateUtils.TryParse(MimeDate, Value) Then
        Throw New FormatException(String.Format("Not a date: {0}", MimeDate))
      End If
      Return Value.UtcDateTime.ToString(UTDateFormat, CultureInfo.InvariantCulture)
    End Function

    Public Function UTDateToDate(UTDate As String) As DateTime
      Return DateTime.ParseExact(UTDate, UTDateFormat, CultureInfo.InvariantCulture,
                                 DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal)
    End Function

  End Module

End Namespace
