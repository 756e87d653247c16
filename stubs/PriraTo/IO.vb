' Stand-in for the maker's utility library (PriraTo.IO): the DirectoryInfo extensions that the library calls.
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace PriraTo.IO

  Public Module DirectoryInfoExtensions

    ''' <summary>
    ''' The named folder inside Directory, created when Create is True.
    ''' </summary>
    <Extension()>
    Public Function GetSubdirectory(Directory As DirectoryInfo, Name As String, Create As Boolean) As DirectoryInfo
      Dim Result As New DirectoryInfo(Path.Combine(Directory.FullName, Name))
      If Create AndAlso Not Result.Exists Then Result.Create()
      Return Result
    End Function

    <Extension()>
    Public Function GetFile(Directory As DirectoryInfo, Name As String) As FileInfo
      Return New FileInfo(Path.Combine(Directory.FullName, Name))
    End Function

  End Module

End Namespace
