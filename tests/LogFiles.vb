Imports System.IO

''' <summary>For every test project: reads a log file that its logger's timer may be appending to.</summary>
Friend Module LogFiles
    ''' <summary>
    ''' The file's text, read with writing and deleting shared: a read that locks the file makes the
    ''' logger's append fail at that moment, and the logger drops that entry.
    ''' </summary>
    Friend Function ReadLog(ByVal file As String) As String
        Using r As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
            Return r.ReadToEnd()
        End Using
    End Function
End Module
