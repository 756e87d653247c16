' Stand-in for the maker's utility library (PriraTo.Threading): a lock held by opening a file exclusively.
Imports System.IO

Namespace PriraTo.Threading

  Public Class FileLockAcquirerPrimitive
    Implements IDisposable

    Private LockStream As FileStream

    Public ReadOnly Property IsLocked As Boolean
      Get
        Return LockStream IsNot Nothing
      End Get
    End Property

    ''' <summary>
    ''' Tries to open LockFile exclusively until Timeout has passed.
    ''' </summary>
    Public Sub New(LockFile As FileInfo, Timeout As TimeSpan)
      Dim GiveUpTime As DateTime = DateTime.Now + Timeout
      Do
        Try
          LockStream = LockFile.Open(FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
        Catch ex As IOException
          If DateTime.Now >= GiveUpTime Then Exit Do
          System.Threading.Thread.Sleep(100)
        End Try
      Loop Until IsLocked
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      If LockStream IsNot Nothing Then
        LockStream.Dispose()
        LockStream = Nothing
      End If
    End Sub

  End Class

End Namespace
