Imports System.IO
Imports System.Reflection
''' <summary>
''' Logger class to log activites in CoreUt.dll with size cap of 10 MB
''' </summary>
Public Class Logger
    ''' <summary>
    ''' This method logs entries into a log file with size cap of 10 MB, shouldLogCurrentTime would prefix current date and time with the entry
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Public Shared Sub LogActivity(ByVal logEntry As String, ByVal shouldLogCurrentTime As Boolean)
        If Not My.Settings.WriteLog Then Exit Sub
        Dim ActivityLog As IO.StreamWriter = Nothing
        Dim location As String = ""
        Try
            location = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\Activity.log" 'status
            If Not IO.File.Exists(location) Then
                IO.File.WriteAllText(location, "")
            End If
            Dim fi As New FileInfo(location)
            If fi.Length > 10485760 Then ' if 10 MB file size is exceeded, the file will be deleted so that more space is available
                IO.File.Delete(location)
                IO.File.WriteAllText(location, "")
            End If
            ActivityLog = IO.File.AppendText(location)
            WriteLog(logEntry, shouldLogCurrentTime, ActivityLog)
        Catch ex As Exception
            Throw New Exception("Un-able to write log at path:" & location, ex)
        Finally
            If Not ActivityLog Is Nothing Then
                ActivityLog.Close()
                ActivityLog.Dispose()
            End If
        End Try

    End Sub
    
    Private Shared Sub WriteLog(ByVal logEntry As String, ByVal shouldLogCurrentTime As Boolean, ByVal ActivityLog As IO.StreamWriter)
        If shouldLogCurrentTime Then
            ActivityLog.WriteLine(DateTime.Now.ToString("dd-MM-yy HH:mm:ss.fff") + ": " + logEntry)
        Else
            ActivityLog.WriteLine(logEntry)
        End If
    End Sub
End Class
