Imports System.Diagnostics.Process
Imports System.IO
Public Class LinuxIOWrapper
    ''' <summary>
    ''' One shell holds for the object's lifetime, so commands from SetIOValue and GetIOValue run in
    ''' the order they are written.
    ''' </summary>
    Dim BashProcess As Process
    Dim MyStreamWriter As StreamWriter
    Dim MyStreamReader As StreamReader

    Public Sub New()
        BashProcess = New Process() With {
        .StartInfo = New ProcessStartInfo("/bin/sh") With {
            .WorkingDirectory = "/RW/",
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardInput = True,
            .RedirectStandardError = False,
            .CreateNoWindow = True
        }
    }

        BashProcess.Start()
        ' GetIOValue reads gpioget replies from this same shell's output.
        MyStreamReader = BashProcess.StandardOutput
        MyStreamWriter = BashProcess.StandardInput
    End Sub

    Public Sub SetIOValue(Chip As Integer, line As Integer, isHigh As Boolean)
        Dim cmd = "/usr/bin/gpioset " & Chip & " " & line & "=" & IIf(isHigh, "1", "0")
        MyStreamWriter.WriteLine("")
        MyStreamWriter.WriteLine(cmd)
        MyStreamWriter.Flush()
    End Sub

    ''' <summary>
    ''' Returns False with isHigh False when the reply line is empty. Otherwise it returns True,
    ''' with isHigh True only for a reply of "1".
    ''' </summary>
    Public Function GetIOValue(ByVal Chip As Integer, ByVal line As Integer, ByRef isHigh As Boolean) As Boolean
        ' A failed read prints its error to the program's error output and an empty line here.
        MyStreamWriter.WriteLine("/usr/bin/gpioget " & Chip & " " & line & " || echo")
        MyStreamWriter.Flush()
        ' ReadLine blocks until the shell prints a line. If the shell has exited it returns
        ' Nothing, which VB compares equal to "", so the False path is taken.
        Dim output = MyStreamReader.ReadLine
        If output = "" Then
            isHigh = False
            Return False
        End If
        Try
            ' Any reply other than "1" reads as low.
            isHigh = (output = "1")
        Catch ex As Exception
            isHigh = False
            Return False
        End Try

        Return True
    End Function

End Class
