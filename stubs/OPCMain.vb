' Stand-in (not the maker's code) for OPCMain of the OPC UA server library, which cannot be had.
' It serves no OPC UA. It lets ProtocolOPCUALocal start and stop a server and hands actions on to
' the kernel (the SellatorBase given to Protocols): it listens on 127.0.0.1, port
' SELLATOR_OPCUA_PORT from the environment or DefaultPort, for lines "<action> [value]" where
' <action> is a member name of SellatorBase.eOPCUAAction (e.g. "ZonesOn", "BoostOn",
' "SetTime 2024-05-01 12:00:00"), calls Kernel.RaiseOPCUAEvent(action, value or Nothing) and
' answers "OK" or "ERR <reason>" per line.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Namespace Global.SellatorOPCServer
    Public Class OPCMain
        Private Const DefaultPort As Integer = 4840

        Private m_Listener As TcpListener
        Private m_Client As TcpClient
        Private m_isRunning As Boolean

        Public Property isRunning As Boolean
            Get
                Return m_isRunning
            End Get
            Set(value As Boolean)
                m_isRunning = value
            End Set
        End Property

        Private Shared Function Port() As Integer
            Dim p As Integer
            If Integer.TryParse(Environment.GetEnvironmentVariable("SELLATOR_OPCUA_PORT"), p) Then Return p
            Return DefaultPort
        End Function

        ''' <summary>
        ''' Blocks (the caller gives it its own thread) until Stop.
        ''' </summary>
        Public Sub StartServerWithKernel(Kernel As Object)
            Dim Base As Sellator.SellatorBase = DirectCast(Kernel, Sellator.SellatorBase)
            m_Listener = New TcpListener(IPAddress.Loopback, Port())
            m_Listener.Start()
            m_isRunning = True
            Try
                While m_isRunning
                    m_Client = m_Listener.AcceptTcpClient()
                    Using reader As New StreamReader(m_Client.GetStream), writer As New StreamWriter(m_Client.GetStream)
                        writer.AutoFlush = True
                        Dim line As String = reader.ReadLine()
                        While line IsNot Nothing And m_isRunning
                            writer.WriteLine(Execute(Base, line.Trim))
                            line = reader.ReadLine()
                        End While
                    End Using
                    m_Client.Close()
                End While
            Catch ex As Exception
                If m_isRunning Then Console.WriteLine("OPCMain stand-in: " & ex.Message)
            Finally
                m_isRunning = False
                m_Listener.Stop()
            End Try
        End Sub

        Private Function Execute(Base As Sellator.SellatorBase, line As String) As String
            If line = "" Then Return "ERR empty"
            Dim parts As String() = line.Split(New Char() {" "c}, 2)
            Dim Action As Sellator.SellatorBase.eOPCUAAction
            If Not [Enum].TryParse(parts(0), True, Action) OrElse Not [Enum].IsDefined(GetType(Sellator.SellatorBase.eOPCUAAction), Action) Then Return "ERR unknown action " & parts(0)
            Try
                Base.RaiseOPCUAEvent(Action, If(parts.Length > 1, parts(1), Nothing))
                Return "OK"
            Catch ex As Exception
                Return "ERR " & ex.Message
            End Try
        End Function

        Public Sub [Stop]()
            m_isRunning = False
            Try
                If m_Listener IsNot Nothing Then m_Listener.Stop()
                If m_Client IsNot Nothing Then m_Client.Close()
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Namespace
