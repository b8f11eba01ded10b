Imports System.IO

Public Class Logger
    Private Shared mLogSync As New Object
    ''' <summary>
    ''' Clears the previous log under the lock, then records the launcher version. AddLog's nested
    ''' SyncLock on the same object succeeds because Monitor locks are reentrant.
    ''' </summary>
    Friend Shared Sub Start(ByVal LauncherVersion As ProgramVersion)
        SyncLock mLogSync
            Try
                If File.Exists(LogFile) Then
                    File.Delete(LogFile)
                End If
            Catch ex As Exception

            End Try
            AddLog("Started v" & LauncherVersion.ToString)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns Nothing if the application path cannot be read, which makes AddLog's write fail
    ''' silently.
    ''' </summary>
    Private Shared Function LogFile() As String
        Try
            Return My.Application.Info.DirectoryPath & "\Log.txt"
        Catch ex As Exception

        End Try
    End Function
    Friend Shared Sub AddLog(ByVal txt As String)
        SyncLock mLogSync
            Try
                My.Computer.FileSystem.WriteAllText(LogFile, Date.Now.ToString & "  " & txt & vbCrLf, True)
            Catch ex As Exception

            End Try
        End SyncLock
    End Sub
End Class
