' Serves as the program's shared entry point and holds its global state. Main prepares the folders
' beside the executable and can run a factory reset from the MasterClear folder. It then builds
' the single SellatorBase into the shared Base field, applies the device-init arguments and shows
' the main form modally. The shared properties and alarm checks read through Base and through the
' hardware object from clsPlattformDependent, so they only work once Main has assigned Base.
' Unhandled exceptions, from the app domain and from Windows Forms threads, all go to one handler
' that puts the outputs into a fault state and reports the error.
Imports System.IO

Partial Public Class clsMain
    ''' <summary>
    ''' Declared without a type, so it is an Object; it stays True unless Main has run, because Main
    ''' sets it to False before building Base.
    ''' </summary>
    Public Shared IsDesignTime = True
    Public Shared WithEvents Base As SellatorBase
    Public Shared GlobalScale As New SizeF(1.28, 1.25)
    Public Shared GlobalSize As New Size(800, 480)
    ''' <summary>
    ''' This default of True lasts only until Main recomputes it after Base exists; the other two
    ''' feature flags are not touched in this class.
    ''' </summary>
    Public Shared isSellatorMouldDoctorFeatureEnabled As Boolean = True
    Public Shared isSellatorPictureViewFeatureEnabled As Boolean = True
    Public Shared isLOGBOOKFeatureEnabled As Boolean = True
    ''' <summary>
    ''' Forwards to clsPlattformDependent on every read, so no copy is kept here and callers always
    ''' see the current device object.
    ''' </summary>
    Friend Shared ReadOnly Property Hardware As Device
        Get
            Return clsPlattformDependent.Hardware
        End Get
    End Property
    Public Shared frmLogin As frmLogin = Nothing

    Public Shared frmZoneDialog As frmZoneDialog = Nothing
    Public Shared frmTextValueInput As frmTextValueInput = Nothing
    Public Shared frmLongMessageBox As frmMessageBox = Nothing

    Public Shared frmTest As frmTest
    ''Zuletzt gelesener RFID Wert
    Public Shared LastReadRFID As String

    Public Shared frmMainRef As frmMain

    ''' <summary>
    ''' Needs Base and its SystemSettings to be loaded, because the limit depends on the configured
    ''' sensor type.
    ''' </summary>
    Public Shared ReadOnly Property MaxSensortTemp As Double
        Get
            Return Hardware.MaxSensorTemp(Base.SystemSettings.SensorType)
        End Get
    End Property

    ''' <summary>
    ''' The same limit, converted by Base into the temperature unit used for display.
    ''' </summary>
    Public Shared ReadOnly Property MaxSensortTempDisplay As Double
        Get
            Return Base.GetDisplayTemp(MaxSensortTemp)
        End Get
    End Property

    ' Folders of the program, set by SellatorBase.
    Public Shared AppPath, SystemPath, ToolsPath, SystemBackupPath, FlagPath, HelpPath, DiagnosticPath As DirectoryInfo
    Public Shared PlattformType As SellatorBase.ePlattformType
    Public Shared ClassCreationTime As DateTime
    Public Shared NANDoubleArray As Double()
    Public Shared ApplicationType As IProtocol.eApplicationType

    ''' <summary>
    ''' Root of the USB stick; the stick counts as present while this folder exists.
    ''' </summary>
    Public Shared USBDirName As String = "/UDisk/"

    Public Shared Function isLinux() As Boolean
        Return PlattformType = SellatorBase.ePlattformType.LinuxEmbedded
    End Function

    ''' <summary>
    ''' Checks the folder again on every call, so removing or inserting the stick shows up at once;
    ''' there is no cached state.
    ''' </summary>
    Public Shared Function isUSBStickAvailable() As Boolean
        Return Directory.Exists(USBDirName)
    End Function

    Public Shared Function GetUSBDirName() As String
        Return USBDirName
    End Function

    ''' <summary>
    ''' Logbooks are kept on the USB stick.
    ''' </summary>
    Public Shared Function GetLogPath() As String
        Return GetUSBDirName()
    End Function

    ''' <summary>
    ''' Numbers in mould and settings files are written culture-independent.
    ''' </summary>
    Public Shared Function StringToDouble(ByVal s As String) As Double
        ' The invariant culture always uses "." as the decimal mark, so "1.5" gives 1.5 even where
        ' the UI culture writes 1,5; a malformed string throws FormatException and Nothing throws
        ' ArgumentNullException.
        Return Double.Parse(s, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Counterpart of StringToDouble: 1.5 becomes "1.5" whatever the device culture is, so files
    ''' written here parse back the same way.
    ''' </summary>
    Public Shared Function DoubleToString(ByVal d As Double) As String
        Return d.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Enum ePowerDisplay
        pdWatt
        pdAmpere
    End Enum

    ''' <summary>
    ''' Without an As clause, these constants take the type of their literals, which is Integer.
    ''' </summary>
    Friend Const CONSTMaxNVSChannels = 64
    Friend Const CONSTMaxNVSChannelsDisplay = 32



    ''' <summary>
    ''' A Windows CE kernel call declared here with byte-array buffers and a Boolean result,
    ''' separate from the IntPtr form used for rebooting.
    ''' </summary>
    Friend Declare Function KernelIoControl Lib "coredll.dll" _
    (ByVal dwIoControlCode As Integer, _
    ByVal inBuf() As Byte, _
    ByVal inBufSize As Integer, _
    ByVal outBuf() As Byte, _
    ByVal outBufSize As Integer, _
    ByRef bytesReturned As Integer) _
    As Boolean

    Friend Shared Function isNVSAlarmCondition() As Boolean
        ' The checks run only when the active tool has NVS channels; any single true condition
        ' raises the alarm, and because Or does not short-circuit, every operand is evaluated.
        ' Example: a tool with 10 channels on a controller that reports 8 is an alarm.
        If Base.Tools.ActiveTool.NVSChannels.Count > 0 Then
            'Alle Fehlerbedingungen bei den Fehlerbedingungen
            Return Base.Tools.ActiveTool.isNVSChannelCountRecieved = False Or _
                clsPlattformDependent.Hardware.NVSController.ErrorType Or _
                clsPlattformDependent.Hardware.NVSController.isConnected = False Or _
                Base.Tools.ActiveTool.NVSChannels.Count > clsPlattformDependent.Hardware.NVSController.ChannelCount Or _
                clsPlattformDependent.Hardware.NVSController.ConfigPending Or _
                clsPlattformDependent.Hardware.NVSController.IsFptRunning
        Else
            ' A tool without NVS channels never raises this alarm, whatever state the controller
            ' is in.
            Return False
        End If
    End Function

    Shared Function isDMSAlarmCondition() As Boolean
        If Base.Tools.ActiveTool.DmsData.ChannelCount > 0 Then
            ' The good/bad alarm wins outright; only when it is clear is the second case checked,
            ' where a bad curve is defined while the real controller, not a simulated one, is
            ' disconnected.
            If Base.Tools.ActiveTool.DmsData.AlarmConditionGoodBad = True Then
                Return True
            ElseIf (Base.Tools.ActiveTool.DmsData.BadCurveDefined AndAlso _
                    Base.Hardware.DMSCtrl.isConnected = False AndAlso _
                    Base.Hardware.DMSCtrl.IsSimulation = False) = True Then
                Return True
            End If
        End If
        ' Reached when there are no DMS channels or when neither case matched.
        Return False
    End Function

    Friend Shared Function isInterfaceMonitoringAlarmCondition() As Boolean
        Return Base.SystemState.isInterfaceMonitoringError
    End Function

    Private Shared Sub GeneralErrorHandler(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        Dim tmpTime As DateTime
        ' The time is taken first, so the log shows when the error arrived and not when the user
        ' finished with the dialogs.
        tmpTime = Now

        ' The outputs are set inside their own Try, so a failing hardware link cannot stop the
        ' error from being reported. With AlarmContactInverse False, the alarm contact is driven
        ' True.
        Try
            With clsPlattformDependent.Hardware
                'Sensorlose "Zone" quasi austellen
                .SetOutputContact(Device.eOutputContact.zne1SensorFault, False)
                .SetOutputContact(Device.eOutputContact.Zne2Sensorfault, False)

                .SetOutputContact(Device.eOutputContact.alarm, Not Base.SystemSettings.AlarmContactInverse)
            End With

        Catch ex As Exception
            'Nichts weiter zu machen...
        End Try

        ' ExceptionObject is typed Object; this implicit conversion to Exception relies on late
        ' binding.
        Dim UnhandledError As Exception = e.ExceptionObject

        Console.WriteLine(UnhandledError.Message)
        Console.WriteLine(UnhandledError.StackTrace)

        ' Only an exception whose message is exactly "Disconnect" takes the reboot path;
        ' everything else goes to the logging loop.
        If UnhandledError.Message <> "Disconnect" Then 'Hmmmm zu wenig fehlerbehandlung!
            ' Each pass retries the log write, so a stick plugged in after the first prompt gets
            ' the record on the next pass.
            Do
                ShowMessagebox("Device system error!" & vbCrLf & _
                "Please connect a USB stick to log the error.", "Internal system error", System.Windows.Forms.MessageBoxButtons.OK)

                Try
                    If Base.isUSBStickAvailable Then

                        ' AppendText adds to SystemError.txt without erasing it, so earlier errors
                        ' stay, each one framed by dashed lines.
                        Dim f As New FileInfo(Path.Combine(Base.USBStickDirName, "SystemError.txt"))
                        Using sw As StreamWriter = f.AppendText
                            sw.WriteLine("-------------------------------------------------------------------------------")
                            sw.WriteLine("System Error: " & tmpTime.ToString)
                            sw.WriteLine("Exeption:")
                            sw.WriteLine(e.ExceptionObject.ToString())
                            sw.WriteLine("-------------------------------------------------------------------------------")
                        End Using

                    Else
                        ShowMessagebox("No USB stick found! Please note this error message!" & vbCrLf & _
                        "(" & e.ExceptionObject.ToString() & ")", "Internal system error", System.Windows.Forms.MessageBoxButtons.OK)
                    End If
                Catch ex As Exception
                    ShowMessagebox("Error writing log file! Please note this error message!" & vbCrLf & _
                        "(" & e.ExceptionObject.ToString() & ")", "Internal system error", System.Windows.Forms.MessageBoxButtons.OK)
                End Try
                ShowMessagebox("Please restart the device!", "Internal system error", System.Windows.Forms.MessageBoxButtons.OK)
                'http://blog.inedo.com/programming/restarting-your-windows-ce-device-in-c/
            Loop      'Das Programm hängt nun in einer Schleife fest!
        Else

            ' The German text says pairing was interrupted and a restart is required; after the
            ' prompts, the reboot program is started.
            ShowMessagebox("Paring wurde unterbrochen. Neustart erforderlich", "Slave Disconnect", System.Windows.Forms.MessageBoxButtons.OK)
            ShowMessagebox("Paring wurde unterbrochen. Neustart erforderlich", "Slave Disconnect", System.Windows.Forms.MessageBoxButtons.OK)
            Process.Start("/sbin/reboot")

        End If


    End Sub


    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment on the UI thread.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main(ByVal Args() As String)
        Threading.Thread.CurrentThread.Name = "MainUIThread"

        ' Both handlers are registered before any setup work, so failures during the factory reset
        ' or the construction of Base are reported too.
        AddHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf GeneralErrorHandler
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf ThreadGeneralErrorHandler

        ' CatchException routes UI-thread exceptions to Application.ThreadException, which is
        ' handled below; this mode must be set before any window is created.
        System.Windows.Forms.Application.SetUnhandledExceptionMode(Windows.Forms.UnhandledExceptionMode.CatchException)

        Dim IsMasterClear As Boolean = False
        Dim tmpFile As FileInfo
        Dim tmpDoMasterClearFlagFile As FileInfo
        Dim tmpS As String

        IsDesignTime = False

        Dim CurrentDirName As String = Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase
        If CurrentDirName.Substring(0, 5).ToUpper = "FILE:" Then CurrentDirName = CurrentDirName.Substring(7)


        ' The System, MasterClear and Tools folders are created if they are missing, so every
        ' later path can rely on them.
        Dim di As New DirectoryInfo(System.IO.Path.GetDirectoryName(CurrentDirName))
        Dim SystemDir As New DirectoryInfo(System.IO.Path.Combine(di.FullName, "System"))
        If Not SystemDir.Exists Then SystemDir.Create()

        Dim MasterClearDir As New DirectoryInfo(System.IO.Path.Combine(SystemDir.FullName, "MasterClear"))
        If Not MasterClearDir.Exists Then MasterClearDir.Create()

        Dim ToolsDir As New DirectoryInfo(System.IO.Path.Combine(di.FullName, "Tools"))
        If Not ToolsDir.Exists Then ToolsDir.Create()


        ' If this flag file sits next to the program, a factory reset runs before SellatorBase is
        ' created, so Base loads the restored files.
        tmpDoMasterClearFlagFile = New FileInfo(System.IO.Path.Combine(di.FullName, "DoMasterClear.txt"))

        ' Reset order: remove the current default tool, move the settings ini to .old (an older
        ' .old is deleted first, because CopyTo without overwrite throws when the target exists),
        ' delete the dictionaries, copy the MasterClear versions in, and empty Tools. A missing
        ' source file makes CopyTo throw.
        If tmpDoMasterClearFlagFile.Exists Then
            tmpFile = New FileInfo(System.IO.Path.Combine(SystemDir.FullName, "FactoryDefaultTool.FTF"))
            tmpFile.Delete()

            tmpFile = New FileInfo(System.IO.Path.Combine(SystemDir.FullName, "FitronTP.old"))
            If tmpFile.Exists Then tmpFile.Delete()

            tmpFile = New FileInfo(System.IO.Path.Combine(SystemDir.FullName, "FitronTP.ini"))
            tmpFile.CopyTo(System.IO.Path.Combine(SystemDir.FullName, "FitronTP.old"))
            tmpFile.Delete()

            For Each tmpFile In New DirectoryInfo(SystemDir.FullName).GetFiles("Dictionary*.txt")
                tmpFile.Delete()
            Next


            tmpFile = New FileInfo(System.IO.Path.Combine(MasterClearDir.FullName, "FactoryDefaultTool.FTF"))
            tmpFile.CopyTo(System.IO.Path.Combine(SystemDir.FullName, "FactoryDefaultTool.FTF"))

            tmpFile = New FileInfo(System.IO.Path.Combine(MasterClearDir.FullName, "FitronTP.ini"))
            tmpFile.CopyTo(System.IO.Path.Combine(SystemDir.FullName, "FitronTP.ini"))

            For Each tmpFile In New DirectoryInfo(MasterClearDir.FullName).GetFiles("Dictionary*.txt")
                tmpFile.CopyTo(System.IO.Path.Combine(SystemDir.FullName, tmpFile.Name))
            Next

            For Each tmpFile In New DirectoryInfo(ToolsDir.FullName).GetFiles
                tmpFile.Delete()
            Next

            ' The flag is removed only after every copy has succeeded, so a failure leaves it in
            ' place and the reset runs again at the next start.
            tmpDoMasterClearFlagFile.Delete()
            IsMasterClear = True
        End If

        tmpDoMasterClearFlagFile = Nothing

        ' Built only after the reset, so Base loads the restored files.
        Base = New SellatorBase(di, clsPlattformDependent.CONSTPlattFormTyp, False)

        ' Only a settings load that fell back to the backup gets a warning; Ok and AllFailed
        ' continue silently.
        Select Case Base.SystemSettings.LoadIniStatus
            Case eLoadIniStatus.Backup_Restored
                ShowMessagebox(Base.Language.GetText("msgBackupRestored", "Achtung, Backup der Einstellungen wurde wiederhergestellt!"), Base.Language.GetText("msgWarning", "Warnung"), MessageBoxButtons.OK)
            Case eLoadIniStatus.Ok
                'Nichts weiter weiter tun!
            Case eLoadIniStatus.AllFailed
                'Nichts weiter weiter tun!
        End Select

        '"Can-Flag" für die Sellator-Magnetventil-Funktion
        isSellatorMouldDoctorFeatureEnabled = Not Base.isDELTRONInstallation And Not Base.isBZTInstallation


        ' After a reset, the fresh settings take their mains, language, protocol, device ID,
        ' network, sensor and unit values from the pre-reset .old file; all other settings keep
        ' their factory values.
        If IsMasterClear Then
            Base.CreateMasterClearSystemSettings(System.IO.Path.Combine(SystemDir.FullName, "FitronTP.old"))

            With Base.MasterClearSystemSettings
                Base.SystemSettings.MainsConnector = .MainsConnector
                Base.SystemSettings.MainsFrequency = .MainsFrequency
                Base.SystemSettings.MainsVoltage = .MainsVoltage

                Base.SystemSettings.LanguageNo = .LanguageNo

                Base.SystemSettings.ProtocolSerial = .ProtocolSerial
                Base.SystemSettings.ProtocolSettingsSerial = .ProtocolSettingsSerial
                Base.SystemSettings.ProtocolEthernet = .ProtocolEthernet
                Base.SystemSettings.ProtocolSettingsEthernet = .ProtocolSettingsEthernet

                Base.SystemSettings.DeviceID = .DeviceID
                Base.SystemSettings.NetworkInterface = .NetworkInterface

                Base.SystemSettings.SensorType = .SensorType
                Base.SystemSettings.TempUnit = .TempUnit
            End With
        End If


        '6.6.2020 Neue init funktion die Sn und config Daten geliefert bekommt
        If Args.Count = 2 Then
            ' Runs only with exactly two arguments; CInt throws when the second one is not
            ' numeric.
            Base.SystemSettings.InitDevice(CInt(Args(1)), Args(0))
            ' The connectors and the hardware follow the new zone count; the mould import below
            ' loads and saves moulds, which needs the hardware.
            Base.InitZoneConnectors()
            ' The hardware has to be running before the mould import below.
            frmMain.StartHardware()

            ' AppendText means that repeated inits add more records to InitDone.txt.
            Dim f_init As New FileInfo(Path.Combine(di.FullName, "InitDone.txt"))
            Dim sw As StreamWriter

            sw = f_init.AppendText
            sw.WriteLine("This is a FLAG file")
            sw.WriteLine("The device init is done!")
            sw.WriteLine("")
            sw.WriteLine("SN=" & Base.SystemSettings.SerialNumber)
            sw.WriteLine("ZoneCount=" & Base.SystemSettings.DeviceZoneCount.ToString)
            sw.Close()

            ' MasterClear is emptied and refilled from the current System files, so a later
            ' factory reset returns to this init state.
            For Each tmpFile In New DirectoryInfo(MasterClearDir.FullName).GetFiles
                tmpFile.Delete()
            Next

            ' Copy FTF intro tool file, prio 0
            tmpFile = New FileInfo(System.IO.Path.Combine(SystemDir.FullName, "FactoryDefaultTool.FTF"))
            tmpFile.CopyTo(System.IO.Path.Combine(MasterClearDir.FullName, "FactoryDefaultTool.FTF"))

            ' Copy FitronTP.ini file
            tmpFile = New FileInfo(System.IO.Path.Combine(SystemDir.FullName, "FitronTP.ini"))
            tmpFile.CopyTo(System.IO.Path.Combine(MasterClearDir.FullName, "FitronTP.ini"))

            ' Copy all Language Dictionaries to master clear directory
            For Each tmpFile In New DirectoryInfo(SystemDir.FullName).GetFiles("Dictionary*.txt")
                tmpFile.CopyTo(System.IO.Path.Combine(MasterClearDir.FullName, tmpFile.Name))
            Next

            ' Any existing device default tool file is removed before the import.
            tmpS = System.IO.Path.Combine(ToolsDir.FullName, Base.Tools.DeviceDefaultToolFileName)
            If System.IO.File.Exists(tmpS) Then System.IO.File.Delete(tmpS)

            'Tools Importieren
            Dim toolsimported = Base.Tools.ImportV1Tools()

            '.V1 Tools wurden importiert --> Flag File for Logbook schreiben
            If toolsimported > 0 Then
                ' A non-zero import count also writes the V1Update.txt flag file; otherwise only
                ' the init message is shown.
                ShowMessagebox(toolsimported.ToString + " moulds imported!", "JETmasterTP Update", MessageBoxButtons.OK)

                Dim f As New FileInfo(Path.Combine(di.FullName, "V1Update.txt"))
                Dim sw_update As StreamWriter

                sw_update = f.AppendText
                sw_update.WriteLine("This is a FLAG file")
                sw_update.WriteLine("The device was updated from V1 to V2!")
                sw_update.WriteLine("")
                sw_update.WriteLine("SN=" & Base.SystemSettings.SerialNumber)
                sw_update.WriteLine("ZoneCount=" & Base.SystemSettings.DeviceZoneCount.ToString)
                sw_update.Close()
            Else
                ShowMessagebox("Device init is done!", "Device init", MessageBoxButtons.OK)
            End If
        End If

        ' The cursor is changed only when the setting is defined; otherwise the system default
        ' stays.
        If Base.AdvancedSettings.isDefinedShowCursor Then
            If Base.AdvancedSettings.ShowCursor = True Then
                System.Windows.Forms.Cursor.Show()
            Else
                System.Windows.Forms.Cursor.Hide()
            End If
        End If

        frmMainRef = New frmMain()
        ' ShowDialog blocks until the main form closes, and only then does shutdown continue.
        frmMainRef.ShowDialog()
        ' The discovery thread is a foreground thread: the process ends once it has stopped.
        Base.UdpDiscovery.stopRunning()

    End Sub


    Private Shared Sub ThreadGeneralErrorHandler(ByVal sender As System.Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        ' Wraps the thread exception as terminating, so both handler sources share one reporting
        ' path.
        GeneralErrorHandler(sender, New UnhandledExceptionEventArgs(e.Exception, True))
    End Sub


    Public Shared Sub ShowHelpBox(ByVal Typ As SellatorBase.eHelpTyp)
        ' A new help form is created on every call.
        Dim frmHelp As New frmHelp
        frmHelp.ShowHelpDialog(Typ)
    End Sub


    Public Shared Function ShowMessagebox(ByVal Message As String, ByVal Caption As String, ByVal Buttons As MessageBoxButtons) As System.Windows.Forms.DialogResult

        Dim frmMessageBox As New frmMessageBox
        ' A new form per call; its ShowMessageBox result is returned to the caller.
        ShowMessagebox = frmMessageBox.ShowMessageBox(Caption, Message, Buttons)

    End Function


    ''' <summary>
    ''' Overload without a button choice that returns no result.
    ''' </summary>
    Public Shared Sub ShowMessagebox(ByVal Message As String, ByVal Caption As String)

        Dim frmMessageBox As New frmMessageBox
        frmMessageBox.ShowMessageBox(Caption, Message)

    End Sub

    Public Shared Function ShowCopyMessagebox(ByVal Message As String, ByVal Caption As String) As frmCopyMessageBox.CopyMessageBoxResult

        Dim frmCopyMessageBox As New frmCopyMessageBox
        ' Returns the copy dialog's own result type rather than a DialogResult.
        ShowCopyMessagebox = frmCopyMessageBox.ShowCopyMessageBox(Caption, Message)

    End Function

    Public Shared Sub ShowLongTermMessagebox(ByVal Message As String, ByVal show As Boolean)
        ' Only one long-running box exists at a time, kept in frmLongMessageBox; a call with show
        ' True reuses it.
        If frmLongMessageBox Is Nothing Then
            frmLongMessageBox = New frmMessageBox
        End If

        ' Closing clears the field, so the next call builds a fresh form; a call with False when
        ' no box exists creates one just to close it.
        If show = False Then
            frmLongMessageBox.Close()
            frmLongMessageBox = Nothing
        Else
            frmLongMessageBox.ShowMessageBoxLong("", Message, MessageBoxButtons.YesNoCancel)
        End If


    End Sub

End Class
