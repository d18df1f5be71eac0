''' <summary>
''' A tiny file logger. It is used for two purposes: it records the run-time
''' errors that <see cref="Program.ShowError"/> catches (so a crash can be investigated
''' afterwards), and it gives the Admin page a file to offer the user when they
''' want to send their program's activity to the developer.
''' 
''' Details worth knowing:
'''   - every entry is appended straight to disk, so nothing is lost if the app
'''     is then killed hard; files are kept in the user profile
'''     (%APPDATA%\ContactLensFittingTool\Logs) so different users do not clash
'''   - one file is kept per day, so a busy day cannot grow an unbounded file
'''   - old files are cleaned away up to once per run, after 30 days
''' </summary>
Public NotInheritable Class Log
    ''' <summary>
    ''' Only shared members are used, so no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The folder that holds the user's log files.</summary>
    Public Shared ReadOnly Property Folder As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ContactLensFittingTool", "Logs")
        End Get
    End Property

    Public Shared Sub Info(message As String)
        Write("INFO ", message)
    End Sub

    Public Shared Sub Warn(message As String)
        Write("WARN ", message)
    End Sub

    Public Shared Sub [Error](where As String, ex As Exception)
        ' A missing exception is logged as "(no details)" rather than failing.
        Write("ERROR", where & ": " & If(ex Is Nothing, "(no details)", ex.ToString()))
    End Sub

    Public Shared Sub [Error](message As String)
        Write("ERROR", message)
    End Sub

    Private Shared ReadOnly _lock As New Object
    Private Shared _cleaned As Boolean

    Private Shared Sub Write(level As String, message As String)
        ' The thread id tells apart lines written by different threads at the same moment.
        Dim line As String = $"{Date.Now:HH:mm:ss.fff} {level} [{Threading.Thread.CurrentThread.ManagedThreadId}] {message}"
        ' One lock serialises every append and the single cleanup sweep, so two threads never
        ' write the file at once.
        SyncLock _lock
            Try
                IO.Directory.CreateDirectory(Folder)
                If Not _cleaned Then
                    ' The flag is set before the sweep, so a sweep that fails is not tried
                    ' again on each later write.
                    _cleaned = True
                    ' Delete files for days gone by so the folder never grows forever.
                    Try
                        For Each file In IO.Directory.GetFiles(Folder, "*.log")
                            ' Age is judged by last write time, not by the date in the file name.
                            If IO.File.GetLastWriteTime(file) < Date.Now.AddDays(-30) Then IO.File.Delete(file)
                        Next
                    Catch
                        ' An old file that cannot be deleted must not cost this entry.
                    End Try
                End If
                ' The file name is taken at write time, so a run past midnight starts a new
                ' day's file.
                IO.File.AppendAllText(IO.Path.Combine(Folder, Date.Now.ToString("yyyy-MM-dd") & ".log"), line & Environment.NewLine)
            Catch
                ' The logger must never be allowed to crash the application.
            End Try
        End SyncLock
    End Sub

End Class
