Imports System.IO
Imports System.Net

Namespace ServerCommunication.Helper
    Public Class Checking
        ''' <summary>
        ''' Whether the version published at updateUrl (its version.txt) differs from the local one
        ''' (version.txt in localFolder). Throws a WebException when updateUrl can't be reached.
        ''' </summary>
        Public Shared Function UpdateAvailable(localFolder As String, updateUrl As String) As Boolean
            Dim localFile = Path.Combine(localFolder, "version.txt")
            Dim localVersion = If(File.Exists(localFile), File.ReadAllText(localFile).Trim, "")
            Using client As New WebClient
                Return client.DownloadString(updateUrl & "version.txt").Trim <> localVersion
            End Using
        End Function
    End Class
End Namespace
