' Stand-in for the maker's utility library (PriraTo.DateExtensions): Unix timestamps in seconds.
Imports System.Runtime.CompilerServices

Namespace PriraTo

  Public Module DateExtensions

    Private ReadOnly UnixEpoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

    ''' <summary>
    ''' Seconds since 1970-01-01 UTC; a local or unspecified time counts as local.
    ''' </summary>
    <Extension()>
    Public Function GetUnixTimestamp(Value As DateTime) As Long
      If Value.Kind <> DateTimeKind.Utc Then Value = Value.ToUniversalTime()
      Return CLng(Math.Floor((Value - UnixEpoch).TotalSeconds))
    End Function

    <Extension()>
    Public Function GetDateTimeFromUnixTimeStamp(Timestamp As Long) As DateTime
      Return UnixEpoch.AddSeconds(Timestamp)
    End Function

  End Module

End Namespace
