' Runs an OPC UA server on its own thread as one of the protocols, and hands it the kernel object
' given at construction. Init and Close both return at once and do their work on background
' threads. A flag shared by all instances is set by Close and cleared when its stop finishes, so a
' start that follows waits for the stop. Before a start creates a new server, it stops and aborts
' any server and thread this instance still holds.
Imports SellatorOPCServer
Imports System.Threading
Public Class ProtocolOPCUALocal
	Implements IProtocol
	Dim m_Kernel As Object
	''' <summary>
	''' The setting strings are split on ';', so "ARBURG;EUROMAP 82.2;ENGEL" gives three choices.
	''' The name is always "OPCUA", whatever type arguments are passed.
	''' </summary>
	Public Sub New(eProtocolTyp As Protocols.eProtocolTyp, eInterfaceTyp As Protocols.eInterfaceTyp, settingStrings As String, defaultSettings As String, kernel As Object)
		_ProtocolTyp = eProtocolTyp
		_InterfaceTyp = eInterfaceTyp
		m_Kernel = kernel
		_DefaultSettingString = defaultSettings
		_PossibleSettingStrings = settingStrings.Split(";"c)
		_Name = "OPCUA"
	End Sub
	Public Overrides Function ToString() As String
		Return Name
	End Function
#Region "Defaults"
	Event RequestFromDevice As IProtocol.RequestFromDeviceEventHandler Implements IProtocol.RequestFromDevice
	Public Event DataReceived As IProtocol.DataReceivedEventHandler Implements IProtocol.DataReceived
	Public Event DataSend As IProtocol.DataSendEventHandler Implements IProtocol.DataSend
	Public Event DataError As IProtocol.DataErrorEventHandler Implements IProtocol.DataError
	Public Event DebugInfo As IProtocol.DebugInfoEventHandler Implements IProtocol.DebugInfo
	Public Event LogEntry As IProtocol.LogEntryEventHandler Implements IProtocol.LogEntry
	Public Event LogDebugEntry As IProtocol.LogDebugEntryEventHandler Implements IProtocol.LogDebugEntry
	Public Event LogMoxaConnection As IProtocol.LogMoxaConnectionEventHandler Implements IProtocol.LogMoxaConnection
	Private _PossibleSettingStrings() As String
	Public ReadOnly Property PossibleSettingStrings As String() Implements IProtocol.PossibleSettingStrings
		Get
			Return _PossibleSettingStrings
		End Get
	End Property
	Private _DefaultSettingString As String
	Public ReadOnly Property DefaultSettingString As String Implements IProtocol.DefaultSettingString
		Get
			Return _DefaultSettingString
		End Get
	End Property
	Private _Name As String
	Public ReadOnly Property Name As String Implements IProtocol.Name
		Get
			Return _Name
		End Get
	End Property
	Private _ProtocolTyp As Protocols.eProtocolTyp
	Public ReadOnly Property ProtocolTyp As Protocols.eProtocolTyp Implements IProtocol.ProtocolTyp
		Get
			Return _ProtocolTyp
		End Get
	End Property
	Private _InterfaceTyp As Protocols.eInterfaceTyp
	Public ReadOnly Property InterfaceTyp As Protocols.eInterfaceTyp Implements IProtocol.InterfaceTyp
		Get
			Return _InterfaceTyp
		End Get
	End Property

	Private _ApplicationTyp As IProtocol.eApplicationType
	Public Property ApplicationTyp As IProtocol.eApplicationType Implements IProtocol.ApplicationTyp
		Get
			Return _ApplicationTyp
		End Get
		Set(ByVal value As IProtocol.eApplicationType)
			_ApplicationTyp = value
		End Set
	End Property

#End Region

	Private m_SellatorOPCServer As OPCMain
	Private m_OPCThread As Thread

	Private m_CloseThread As Thread
	Private m_InitThread As Thread
	''' <summary>
	''' Shared, so a close on any instance holds back a start on every instance. It keeps a Boolean
	''' in an Object, which the wait loop in InitInternal tests.
	''' </summary>
	Private Shared isClosing As Object = False
	''' <summary>
	''' None of the arguments are used, and the result is always True, because the start runs on its
	''' own thread and its outcome is not reported back.
	''' </summary>
	Public Function Init(DeviceID As Integer, DeviceZoneCount As Integer, Port As String, SettingString As String, FirstZoneNo As Integer) As Boolean Implements IProtocol.Init
		m_CloseThread = New Thread(AddressOf InitInternal)
		m_CloseThread.Start()

		Return True
	End Function


	''' <summary>
	''' Checks once a second while a close is still stopping the server, so the old server is
	''' stopped before a new one is made.
	''' </summary>
	Private Sub InitInternal()
		While isClosing
			Thread.Sleep(1000)
			Console.WriteLine("Sleeping")

		End While

		' Any server and thread this instance still holds are stopped and aborted before they are
		' replaced. This includes a server that Close has already stopped.
		If m_SellatorOPCServer IsNot Nothing AndAlso m_OPCThread IsNot Nothing Then
			m_SellatorOPCServer.Stop()
			m_OPCThread.Abort()

		End If


		Try
			m_SellatorOPCServer = New OPCMain
			' The server runs on this thread, so InitInternal returns without waiting for it. An
			' error while the server or thread is being created is dropped by the empty Catch.
			m_OPCThread = New Thread(Sub()
				m_SellatorOPCServer.StartServerWithKernel(m_Kernel)
			End Sub)
			m_OPCThread.Start()

		Catch ex As Exception

		End Try

	End Sub

	Public Sub Close() Implements IProtocol.Close
		' Set before the close thread starts, so that an Init right after this call waits until
		' the stop is done.
		isClosing = True
		m_CloseThread = New Thread(AddressOf CloseInternal)
		m_CloseThread.Start()

	End Sub

	''' <summary>
	''' isRunning is cleared before Stop is called. Any error is logged, and isClosing is cleared in
	''' every case, so a waiting InitInternal always goes on.
	''' </summary>
	Public Sub CloseInternal()
		Console.WriteLine("CloseInternal")
		Try
			m_SellatorOPCServer.isRunning = False
			m_SellatorOPCServer.Stop()

		Catch ex As Exception
			Console.WriteLine(ex)
		End Try
		isClosing = False
		Console.WriteLine("CloseInternal done")

	End Sub

End Class
