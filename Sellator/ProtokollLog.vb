''' <summary>
''' Appends timestamped lines to a protocol file on the USB stick, but only when the stick is
''' present and the file already exists there. The writer opens lazily and flushes every line. After
''' a failure it is dropped and reopened no sooner than 20 seconds after the last open attempt.
''' </summary>
Public Class ProtokollLog
    Private m_LogFileStream As System.IO.StreamWriter
    Private m_LastTry As Date = New Date(0)
    Private Const format As String = "dd.MM.yyyy HH:mm:ss"


    ''' <summary>
    ''' Protokoll.txt is used when both files exist; when neither exists, the message is dropped.
    ''' </summary>
    Public Sub Log(ByVal Message As String)
        If clsMain.Base.isUSBStickAvailable Then
            If System.IO.File.Exists(System.IO.Path.Combine(clsMain.Base.GetUSBDirName, "Protokoll.txt")) Then
                LogToFile(Message, "Protokoll.txt")
            ElseIf System.IO.File.Exists(System.IO.Path.Combine(clsMain.Base.GetUSBDirName, "Protocol.txt")) Then
                LogToFile(Message, "Protocol.txt")
            End If
        End If
    End Sub

    Private Sub LogToFile(ByVal Message As String, ByVal FileName As String)
        Try

            If m_LogFileStream Is Nothing Then
                ' m_LastTry starts at Date(0), so the first open happens at once.
                If m_LastTry.AddSeconds(20) < Date.Now Then
                    m_LastTry = Date.Now
                    m_LogFileStream = System.IO.File.AppendText(System.IO.Path.Combine(clsMain.Base.GetUSBDirName, FileName))
                    m_LogFileStream.AutoFlush = True
                    m_LogFileStream.WriteLine(Date.Now.ToString(format) & vbTab & "Log Started")
                End If
            End If

            If Not m_LogFileStream Is Nothing Then
                m_LogFileStream.WriteLine(Date.Now.ToString(format) & vbTab & Message)
            End If

        Catch ex As Exception
            ' Close can throw here, for example when the stream was never opened, so that error is
            ' swallowed before the reference is cleared.
            Try
                m_LogFileStream.Close()
                m_LogFileStream.Dispose()
            Catch
            End Try
            m_LogFileStream = Nothing
        End Try
    End Sub

End Class
