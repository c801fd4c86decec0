''' <summary>
''' Stand-in for the Windows scripting runtime's Scripting.FileSystemObject, compiled into the program so
''' that CreateObject finds it: the members the log file uses, writing a real text file.
''' </summary>
<ProgId("Scripting.FileSystemObject")> _
Public Class FileSystemObject

    Public Function FileExists(ByVal path As String) As Boolean
        Return IO.File.Exists(path)
    End Function

    Public Function CreateTextFile(ByVal path As String, Optional ByVal overwrite As Boolean = True) As TextStream
        Return New TextStream(New IO.StreamWriter(path, Not overwrite))
    End Function

End Class

''' <summary>
''' The text stream that CreateTextFile returns. Lines end in CR LF, as the scripting runtime writes them.
''' </summary>
Public Class TextStream
    Private writer As IO.StreamWriter

    Public Sub New(ByVal writer As IO.StreamWriter)
        Me.writer = writer
        writer.AutoFlush = True
    End Sub

    Public Sub Write(ByVal text As String)
        SyncLock writer
            writer.Write(text)
        End SyncLock
    End Sub

    Public Sub WriteLine(ByVal text As String)
        SyncLock writer
            writer.Write(text & vbCrLf)
        End SyncLock
    End Sub

    Public Sub Close()
        writer.Close()
    End Sub
End Class
