Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports System.Threading
''' <summary>
''' Linux serial access: stty sets the line, a cat child process reads the device, and a SerialPort
''' on the same name does the writing.
''' </summary>
Public Class LinuxTTYWrapper
	Private m_SerialPort As IO.Ports.SerialPort
	Private m_Reader As IO.FileStream
	Private WithEvents m_Thread As System.Threading.Thread
	Private m_PortName As String
	Private m_KeepRunning As Boolean = True
	Public Event NewData As System.Action
	Public m_ReadQueue As New Queue(Of Byte)

	Private m_Params As Dictionary(Of String, String) = New Dictionary(Of String, String)
	Private buffer() As Byte = New Byte(1024) {}
	Private ProInf As System.Diagnostics.ProcessStartInfo
	Public Sub New(ByVal portName As String)
		m_PortName = portName
		m_SerialPort = New Ports.SerialPort(portName)

		' Values are stty flags, added after "sane" when Open runs, so a change made to them after
		' Open only applies at the next Open. Baud rate, data bits and stop bits are set on the
		' SerialPort too, which sets them on the line again when it opens after stty.
		m_Params("dtr") = "-hupcl"

		' Stops the driver from turning a received CR into LF.
		m_Params("icr") = "-icrnl"

		'RTs inaktiv
		m_Params("rts") = "-crtscts"

		' Turns parity off on the line. The Parity property sets the SerialPort object, not this
		' list.
		m_Params("par") = "-parenb"

	End Sub

	Public ReadOnly Property DataAvailable As Boolean
		Get
			Return m_ReadQueue.Count > 0
		End Get
	End Property

	Public Property Parity As Ports.Parity
		Get
			Return m_SerialPort.Parity
		End Get
		Set
			m_SerialPort.Parity = Value
		End Set
	End Property

	Public Sub Open()
		Console.WriteLine("Start TTY")
		Try

			Dim str As String = "-F """ & m_PortName & """ sane "
			For Each item In m_Params
				str += item.Value & " "
			Next

			Console.WriteLine(str)

			' Waits for stty so the line is set before cat starts reading.
			Process.Start("stty", str).WaitForExit()

		Catch ex As Exception
			Console.WriteLine("TTY failed")

		End Try

		ProInf = New ProcessStartInfo("cat", """" & m_PortName & """")
		ProInf.RedirectStandardOutput = True
		ProInf.UseShellExecute = False
		ReadProcess = Process.Start(ProInf)

		' The output is read as the bytes the device sent.
		ReadProcess.StandardOutput.BaseStream.BeginRead(buffer, 0, buffer.Length, AddressOf ReadProcess_OutputDataReceived, ReadProcess.StandardOutput.BaseStream)

		Try

			m_SerialPort.Open()

		Catch ex As Exception
			Console.WriteLine("SP failed")

		End Try

	End Sub

	Public Sub Close()
		m_KeepRunning = False
		Try
			ReadProcess.Kill()

		Catch ex As Exception
			Console.WriteLine(ex.Message)

		End Try

		m_SerialPort.Close()
	End Sub

	Public Sub Write(ByVal data() As Byte)
		Try
			m_SerialPort.Write(data, 0, data.Length)
			Console.WriteLine("gna²")

		Catch ex As Exception
			Console.WriteLine(ex.Message)
			GoTo jmp

		End Try

		Return
jmp:
		Console.WriteLine("senden?  " & data.Length)
	End Sub

	Private WithEvents ReadProcess As Process

	Private Sub ReadProcess_OutputDataReceived(ar As IAsyncResult)
		Dim output As IO.Stream = ar.AsyncState
		Dim count As Integer = output.EndRead(ar)
		' A read of no bytes marks the end of the cat output.
		If count = 0 Then Return
		Console.WriteLine(System.Text.Encoding.ASCII.GetString(buffer, 0, count))

		' The bytes are queued as they came, CR, LF and bytes above 127 included.
		For i = 0 To count - 1
			m_ReadQueue.Enqueue(buffer(i))

		Next

		RaiseEvent NewData()
		output.BeginRead(buffer, 0, buffer.Length, AddressOf ReadProcess_OutputDataReceived, output)
	End Sub

	Public Property RtsEnable As Boolean
		Get
			Return m_Params("rts") = "-crtscts"
		End Get
		Set
			m_Params("rts") = "-crtscts"
		End Set
	End Property

	Public Property BaudRate As Integer
		Get
			' Throws if BaudRate was never set, because "baud" has no default entry.
			Return Convert.ToInt32(m_Params("baud"))
		End Get
		Set
			m_Params("baud") = Value.ToString
			m_SerialPort.BaudRate = Value
		End Set
	End Property

	Public Property DataBits As Integer
		Get
			' The value is stored as "cs8", for example, and Substring(2) reads back 8. Throws if
			' it was never set.
			Return Convert.ToInt32(m_Params("cs").Substring(2))
		End Get
		Set
			m_Params("cs") = "cs" & Value
			m_SerialPort.DataBits = Value
		End Set
	End Property

	Public Property DtrEnable As Boolean
		Get
			Return False
		End Get
		Set
		End Set
	End Property

	Public Property Handshake As Ports.Handshake
		Get
			Return Ports.Handshake.None
		End Get
		Set
		End Set
	End Property

	Public Property StopBits As Ports.StopBits
		Get
			' "-cstopb" means one stop bit and "cstopb" means two. Throws if it was never set.
			Return IIf(m_Params("stopbits") = "-cstopb", Ports.StopBits.One, Ports.StopBits.Two)
		End Get
		Set
			m_Params("stopbits") = IIf(Value = Ports.StopBits.One, "-cstopb", "cstopb")
			m_SerialPort.StopBits = Value
		End Set
	End Property

End Class
