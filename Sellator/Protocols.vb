''' <summary>
''' Holds every protocol the program offers, built in a fixed order by the constructor. The entries
''' are split into serial and Ethernet groups by interface type: TCP counts as Ethernet and
''' everything else as serial. The count and by-index lookups use that same split, so their
''' positions agree. A protocol type counts as licensed when a file named after its enum number lies
''' beside the running assembly.
''' </summary>
Public Class Protocols
	Inherits List(Of IProtocol)

	''' <summary>
	''' The numbers run from ptNone = 0 to ptRFIDDumy = 7 and form the licence file names.
	''' Reordering the members changes which file each type needs.
	''' </summary>
	Enum eProtocolTyp
		ptNone
		ptEltotech
		ptARBURG
		ptFANUC
		ptSellatorModbus
		ptEngel
		ptOPCUA
		ptRFIDDumy
	End Enum

	Enum eInterfaceTyp
		itTTY 'Linux
		itRS232
		itRS485
		itTCP
	End Enum

	''' <summary>
	''' TTY, RS232 and RS485 all count as serial here, which gives 4 for the list the constructor
	''' builds.
	''' </summary>
	Public Function CountSerial() As Integer
		Return Where(Function(x) x.InterfaceTyp <> eInterfaceTyp.itTCP).Count
	End Function

	Public Function CountEthernet() As Integer
		Return Where(Function(x) x.InterfaceTyp = eInterfaceTyp.itTCP).Count
	End Function

	''' <summary>
	''' The order of the Add calls sets the indices that the ByIndex lookups return. Serial choices
	''' give baud, data bits, parity and stop bits, as in "9600,7,E,1". Each entry gets its choices
	''' separated by ';' plus a default, and only the OPC UA entry receives the kernel.
	''' </summary>
	Sub New(Optional VarioKernel As Object = Nothing)
		MyBase.New
		Dim tmp As IProtocol

		'impA10
		tmp = New ProtocolEloTech(eProtocolTyp.ptEltotech, eInterfaceTyp.itRS232, "9600,7,E,1;9600,8,N,1;19200,7,E,1;19200,8,N,1;4800,7,E,1;4800,8,N,1;38400,7,E,1;38400,8,N,1;9600,8,E,1;19200,8,E,1;4800,8,E,1;38400,8,E,1", "9600,7,E,1")
		Add(tmp)

		'ImpA9 , kein unterschied zu A10
		tmp = New ProtocolEloTech(eProtocolTyp.ptEltotech, eInterfaceTyp.itRS485, "9600,7,E,1;9600,8,N,1;19200,7,E,1;19200,8,N,1;4800,7,E,1;4800,8,N,1;38400,7,E,1;38400,8,N,1;9600,8,E,1;19200,8,E,1;4800,8,E,1;38400,8,E,1", "9600,7,E,1")  'RS485
		Add(tmp)

		tmp = New ProtocolARBURG(eProtocolTyp.ptARBURG, eInterfaceTyp.itTTY, "4800,8,E,1,A1;4800,8,E,1,A2", "4800,8,E,1,A1")	'RS232
		Add(tmp)

		tmp = New ProtocolFanucOldNurRS485(eProtocolTyp.ptFANUC, eInterfaceTyp.itRS485, "9600,7,E,1;9600,8,N,1;19200,7,E,1;19200,8,N,1;38400,7,E,1;38400,8,N,1", "9600,8,N,1")
		Add(tmp)

		tmp = New ProtocolFanucOldNurRS485(eProtocolTyp.ptFANUC, eInterfaceTyp.itTCP, "4001;4002;4003;5001;5002;5003", "4001")  'TCP/IP
		Add(tmp)

		tmp = New ProtocolModbus(eProtocolTyp.ptSellatorModbus, eInterfaceTyp.itTCP, "FTP-Settings", "FTP-Settings")  'TCP/IP
		Add(tmp)

		tmp = New ProtocolEloTech(eProtocolTyp.ptEltotech, eInterfaceTyp.itTCP, "Moxa-Settings", "Moxa-Settings")  'TCP/IP
		Add(tmp)

		tmp = New ProtocolEngelTCP(eProtocolTyp.ptEngel, eInterfaceTyp.itTCP, "Moxa-Settings", "Moxa-Settings")  'TCP/IP
		Add(tmp)

		Dim paramString As String = "ARBURG;EUROMAP 82.2;ENGEL;FANUC;KISTLER;DEMAG;HAITIAN;BATTENFELD"
		tmp = New ProtocolOPCUALocal(eProtocolTyp.ptOPCUA, eInterfaceTyp.itTCP, paramString, "EUROMAP 82.2", VarioKernel)  'TCP/IP

		Add(tmp)

	End Sub

	Public Function isProtocolLicenced(Typ As eProtocolTyp) As Boolean
		Try
			' For example, ptOPCUA has the value 6, so it needs "Protocol6.LIC".
			Dim licenceFileName As String = "Protocol" & CType(Typ, Integer).ToString & ".LIC"
			Dim assemblyString As String = System.Reflection.Assembly.GetExecutingAssembly().GetName.CodeBase
			If assemblyString.StartsWith("file:///") Then assemblyString = assemblyString.Substring("file://".Length)
			Return IO.File.Exists(IO.Path.Combine(IO.Path.GetDirectoryName(assemblyString), licenceFileName))

		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Idx counts from 1 among serial entries only. With the constructor's list, 1 gives the RS232
	''' EloTech entry and 3 the ARBURG TTY entry. An Idx of 0, a negative number or one above the
	''' count gives Nothing.
	''' </summary>
	Public Function GetSerialProtocolByIndex(Idx As Integer) As IProtocol
		Dim tmp As IProtocol = Nothing
		Dim cnt As Integer = 0
		For Each item As IProtocol In Me
			If item.InterfaceTyp <> eInterfaceTyp.itTCP Then
				cnt += 1
				If cnt = Idx Then tmp = item
			End If
		Next
		Return tmp
	End Function

	''' <summary>
	''' Counts from 1 over the TCP entries in the same way. Here 1 gives the FANUC TCP entry and 5,
	''' the last, gives the OPC UA entry.
	''' </summary>
	Public Function GetEthernetProtocolByIndex(Idx As Integer) As IProtocol
		Dim tmp As IProtocol = Nothing
		Dim cnt As Integer = 0
		For Each item As IProtocol In Me
			If item.InterfaceTyp = eInterfaceTyp.itTCP Then
				cnt += 1
				If cnt = Idx Then tmp = item
			End If
		Next
		Return tmp
	End Function


End Class
