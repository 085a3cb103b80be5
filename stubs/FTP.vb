' Stand-in for the FTP client class of the Windows-CE library (OpenNETCF.Net.Ftp) that
' NVSController imports to put the PLC program on the NVS board. Only the members NVSController
' calls; the work is done by .NET's own FTP client (System.Net.FtpWebRequest).
Imports System.IO
Imports System.Net

Namespace Global.OpenNETCF.Net.Ftp

    Public Class FTP
        Public Event Connected()

        Private m_Host As String
        Private m_Credentials As NetworkCredential
        Private m_Directory As String = ""

        Public Sub New(ByVal Host As String)
            m_Host = Host
        End Sub

        Public Property ConnectionTimeout As Integer = 30000
        Public Property BufferSize As Integer = 4096
        ''' <summary>
        ''' 0 transfers files byte for byte (binary), any other value as text.
        ''' </summary>
        Public Property TransferType As Integer = 0

        ''' <summary>
        ''' Logs in by listing the root directory; throws at once when that fails. Connected is
        ''' raised afterwards on a worker thread, as the caller expects an asynchronous connect.
        ''' </summary>
        Public Sub BeginConnect(ByVal User As String, ByVal Password As String)
            m_Credentials = New NetworkCredential(User, Password)
            GetFileList(False)
            System.Threading.ThreadPool.QueueUserWorkItem(Sub(state) RaiseEvent Connected())
        End Sub

        Public Sub ChangeDirectory(ByVal Dir As String)
            m_Directory = (m_Directory & "/" & Dir).Trim("/"c)
        End Sub

        ''' <summary>
        ''' The names in the current directory. The flag (always False here) is not used.
        ''' </summary>
        Public Function GetFileList(ByVal Detailed As Boolean) As String
            Using Response As FtpWebResponse = CreateRequest("", WebRequestMethods.Ftp.ListDirectory).GetResponse()
                Using Reader As New StreamReader(Response.GetResponseStream())
                    Return Reader.ReadToEnd()
                End Using
            End Using
        End Function

        Public Sub DeleteFile(ByVal Name As String)
            CreateRequest(Name, WebRequestMethods.Ftp.DeleteFile).GetResponse().Close()
        End Sub

        Public Sub SendFile(ByVal Source As Stream, ByVal RemoteName As String)
            Dim Request As FtpWebRequest = CreateRequest(RemoteName, WebRequestMethods.Ftp.UploadFile)
            Using Target As Stream = Request.GetRequestStream()
                Source.CopyTo(Target, Math.Max(BufferSize, 1))
            End Using
            Request.GetResponse().Close()
        End Sub

        ''' <summary>
        ''' Each request uses its own control connection, so there is nothing left open here.
        ''' </summary>
        Public Sub Disconnect()
            m_Credentials = Nothing
        End Sub

        Private Function CreateRequest(ByVal Name As String, ByVal Method As String) As FtpWebRequest
            Dim Path As String = m_Directory
            If Name <> "" Then Path = (Path & "/" & Name).Trim("/"c)
            Dim Request As FtpWebRequest = WebRequest.Create("ftp://" & m_Host & "/" & Path)
            Request.Method = Method
            Request.Credentials = m_Credentials
            Request.Timeout = ConnectionTimeout
            Request.UseBinary = (TransferType = 0)
            Request.KeepAlive = False
            Return Request
        End Function
    End Class

End Namespace
