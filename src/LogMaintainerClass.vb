''' <summary>
''' Queues log lines in memory, keyed by file name, and writes them out once a second from a
''' thread-pool loop. A second loop prunes the logs folder down to the newest .log files.
''' StartWorker checks the path and queues both loops. StopWorker sets StopIt, which each loop
''' checks on every pass, then flushes whatever is still queued. Log and Flush share LogQueues under
''' its own lock, and FlushLock lets only one flush run at a time.
''' </summary>
Public Class LogMaintainerClass

    Enum MaintenanceModes
        Zip
        Delete
    End Enum

    Public MaintenanceMode As MaintenanceModes = MaintenanceModes.Delete
    ''' <summary>
    ''' Pruning keeps this many of the newest .log files, whatever their age.
    ''' </summary>
    Public MaintainDays As Integer = 45
    Public LogsPath As String
    Public StopIt As Boolean
    Public LogQueues As New Dictionary(Of String, List(Of String))
    Private ReadOnly FlushLock As New Object

    Sub New()
        LogsPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Galdero Tech\" & My.Application.Info.ProductName & "\Logs")
    End Sub

    Sub StartWorker()
        ' These guards keep the deleting loop inside a folder whose path mentions logs and has no
        ' parent-directory step.
        If Not LogsPath.ToLower.Contains("logs") Then Throw New Exception("Path does not include 'logs'")
        If LogsPath.Contains("..") Then Throw New Exception("Path contains '..'")
        ' Worker only acts in Delete mode, so Zip is rejected before any loop starts.
        If MaintenanceMode = MaintenanceModes.Zip Then Throw New NotSupportedException
        StopIt = False
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf Worker)
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf FileLogger)
    End Sub

    Sub StopWorker()
        StopIt = True
        Flush()
    End Sub

    ''' <summary>
    ''' The key "Default" is turned into a dated file name at flush time, so the date used is the
    ''' flush date.
    ''' </summary>
    Sub Log(s As String, Optional Filename As String = "Default")
        SyncLock LogQueues
            If Not LogQueues.ContainsKey(Filename) Then LogQueues(Filename) = New List(Of String)
            LogQueues(Filename).Add(s)
        End SyncLock
    End Sub

    Private Sub Worker()
        While Not StopIt
            Try
                If IO.Directory.Exists(LogsPath) Then
                    Dim Files() As String = IO.Directory.GetFiles(LogsPath, "*.log")
                    For i = 0 To Files.Length - 1
                        ' Putting a sortable timestamp and a tab before each path lets a plain
                        ' string sort order the files by last write time; after Reverse, the
                        ' oldest file is last.
                        Files(i) = IO.File.GetLastWriteTime(Files(i)).ToString("yyyy-MM-ddTHH:mm:ss") & vbTab & Files(i)
                    Next
                    Array.Sort(Files)
                    Array.Reverse(Files)
                    While Files.Length > MaintainDays
                        Select Case MaintenanceMode

                            Case MaintenanceModes.Delete
                                Debug.WriteLine("Deleting " & Files(Files.Length - 1))
                                ' Splitting on the tab gets back the path that follows the
                                ' timestamp.
                                IO.File.Delete(Files(Files.Length - 1).Split(vbTab)(1))

                        End Select
                        ' Dropping the last entry on each pass shrinks the list until MaintainDays
                        ' files remain.
                        Array.Resize(Files, Files.Length - 1)
                    End While
                End If
            Catch ex As Exception
                Debug.WriteLine("LogMaintainer: " & ex.Message)
            End Try
            Threading.Thread.Sleep(1000)
        End While
    End Sub

    Private Sub FileLogger()
        While Not StopIt
            Flush()
            Threading.Thread.Sleep(1000)
        End While
    End Sub

    Public Sub Flush()
        Dim filesToWrite As New Dictionary(Of String, System.Text.StringBuilder)
        ' One flush at a time, so the background flush and StopWorker's never open a file together.
        SyncLock FlushLock
            Try
                SyncLock LogQueues
                    If LogQueues.Count > 0 Then
                        For Each kvp In LogQueues
                            filesToWrite(kvp.Key) = New System.Text.StringBuilder
                            For Each s In kvp.Value
                                filesToWrite(kvp.Key).AppendLine(s)
                            Next
                            ' The keys stay, so later flushes build empty text for idle files and
                            ' append nothing to them.
                            kvp.Value.Clear()
                        Next
                    End If
                End SyncLock
                ' Disk writes happen outside the LogQueues lock, so callers of Log are not held up
                ' by file I/O.
                If filesToWrite.Count > 0 Then
                    If Not IO.Directory.Exists(LogsPath) Then IO.Directory.CreateDirectory(LogsPath)
                    For Each kvp In filesToWrite
                        Dim fname As String
                        If kvp.Key = "Default" Then fname = Now.ToString("yyyy-MM-dd") Else fname = kvp.Key
                        ' Append mode adds to an existing file, and FileShare.Read lets other
                        ' readers open the log while it is being written.
                        Using fs = New IO.FileStream(IO.Path.Combine(LogsPath, fname & ".log"), IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
                            Using s = New IO.StreamWriter(fs)
                                s.Write(kvp.Value.ToString)
                            End Using
                        End Using
                    Next
                End If
            Catch ex As Exception
                Debug.WriteLine("Can't save log. " & ex.Message)
            End Try
        End SyncLock
    End Sub

End Class
