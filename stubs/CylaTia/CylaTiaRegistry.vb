' Stand-in for the mail server's settings (CylaTia): values under HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\Mail.
Imports Microsoft.Win32

Namespace CylaTia

  Public Class CylaTiaRegistry

    ''' <summary>
    ''' The value Name under the Key of the mail server's settings, else DefaultValue.
    ''' </summary>
    Public Shared Function GetValue(Key As String, Name As String, DefaultValue As Object) As Object
      Dim Value As Object = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\Mail\" & Key, Name, DefaultValue)
      Return If(Value, DefaultValue)
    End Function

  End Class

End Namespace
