''' <summary>
''' Debug form for a hardware device with two views: a panel of input and output pins and a panel of
''' zone runtime data, mounted drives and extra values. Load builds one grid row per pin, zone and
''' extra entry. A 500 ms timer then refreshes those rows in place by index, so the rows must keep
''' the order in which Load added them. Clicking an output pin's button toggles it through LinuxIo.
''' Other buttons save two settings and close, run an external touch-configuration load, or run a
''' shell chain that sets the network address and syncs the clock.
''' </summary>
Public Class frmVarioDebug

    Private WithEvents Debug_Timer As System.Windows.Forms.Timer
    Private Once As Boolean = True
    ''' <summary>
    ''' CType throws InvalidCastException if the shared hardware object is not a DRV_TR16, so the
    ''' form cannot be created for other hardware.
    ''' </summary>
    Private hw As DRV_TR16 = CType(clsMain.Base.Hardware, DRV_TR16)


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        Width = 784
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    Private Sub SellatorButton1_Click(sender As Object, e As EventArgs) Handles SellatorButton1.Click

        ' Stops refreshes before closing, so no tick writes to the grids while the form is being
        ' disposed.
        Debug_Timer.Stop()

        clsMain.Base.AdvancedSettings.ExtraDebugButtons = chkDebug.Checked
        clsMain.Base.AdvancedSettings.isSimulation = chkSimulation.Checked

        ' Persists the two checkbox values just copied into AdvancedSettings. Load reads them back
        ' the next time the form opens.
        clsMain.Base.AdvancedSettings.WriteConfig()

        Close()
    End Sub

    Private Sub frmVarioDebug_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Both panels share one position and SetUpLayout switches only their visibility, so
        ' exactly one view shows at a time.
        panIOs.Location = New Point(12, 12)
        panDEBUG.Location = New Point(12, 12)

        SetUpLayout(True)
        StartPosition = FormStartPosition.CenterScreen

        ' Input and output pins go to separate grids in enumeration order. Example: pins A
        ' (input), B (output), C (input) give input rows 0 = A and 1 = C, and output row 0 = B.
        ' CheckIOsOnGrid repeats this enumeration with its own counters to find each row again.
        For Each a In hw.DebugPinInfo
            Select Case a.direction
                Case Device.IODebugInfo.eDirection.INPUT
                    DataGridViewInput.Rows.Add(a.Pin, a.Description)
                Case Device.IODebugInfo.eDirection.OUTPUT
                    ' The middle column is left empty here. Clicks on it are handled in
                    ' DataGridViewOutput_CellContentClick, and CheckIOsOnGrid colours its cell.
                    DataGridViewOutput.Rows.Add(a.Pin, "", a.Description)
            End Select
        Next

        For Each o In clsMain.Base.Hardware.Zones
            ' Adds only empty rows, one per zone. CheckRunTime fills row i from zone i on each
            ' tick.
            DataGridViewZones.Rows.Add()
        Next

        For Each a In hw.DebugPDOs
            ' Shows -1 as a placeholder until the first tick, when CheckExtra writes the real
            ' value into the same row index.
            DataGridViewExtra.Rows.Add(a.Name, -1)
        Next


        For Each c As DataGridViewColumn In DataGridViewZones.Columns
            c.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        For Each c As DataGridViewColumn In DataGridViewDrives.Columns
            c.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        For Each c As DataGridViewColumn In DataGridViewInput.Columns
            c.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        For Each c As DataGridViewColumn In DataGridViewOutput.Columns
            c.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        For Each c As DataGridViewColumn In DataGridViewExtra.Columns
            c.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        ' The timer starts only after every grid has its rows, because the tick handlers index
        ' rows directly.
        Debug_Timer = New Timer
        Debug_Timer.Interval = 500
        Debug_Timer.Start()

        chkDebug.Checked = clsMain.Base.AdvancedSettings.ExtraDebugButtons
        chkSimulation.Checked = clsMain.Base.AdvancedSettings.isSimulation

        Try
            ' Mounts the SD card partition so it can appear in the drives grid. Any exception from
            ' starting the process is swallowed, so the form still opens.
            System.Diagnostics.Process.Start("/bin/mount", "/dev/mmcblk0p1 /media/SDCard")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SetUpLayout(ByVal isIOs As Boolean)
        If isIOs Then
            panDEBUG.Visible = False
            panIOs.Visible = True

            ' The button for the view already on screen is disabled, leaving only the button that
            ' switches to the other view.
            SellatorButton2.Enabled = False
            SellatorButton3.Enabled = True

        Else
            panDEBUG.Visible = True
            panIOs.Visible = False

            SellatorButton2.Enabled = True
            SellatorButton3.Enabled = False
        End If
    End Sub
    Private Sub debug_Timer_Tick(sender As Object, e As EventArgs) Handles Debug_Timer.Tick

        ' Runs on the UI thread every 500 ms, so every grid refreshes together in one pass.
        CheckIOsOnGrid()
        CheckMounts()
        CheckRunTime()
        CheckExtra()
    End Sub

    Private Sub CheckExtra()
        For i = 0 To hw.DebugPDOs.Count - 1
            Dim a = hw.DebugPDOs.Item(i)
            ' Row i is assumed to belong to DebugPDOs item i, which holds while the list keeps the
            ' count and order it had in Load.
            DataGridViewExtra.Rows(i).Cells(1).Value = a.Value.ToString
        Next
        DataGridViewExtra.Refresh()
    End Sub

    Private Sub CheckRunTime()

        For i As Integer = 0 To clsMain.Base.Hardware.Zones.Count - 1
            Dim z = clsMain.Base.Hardware.Zones(i)
            ' Integer division gives four zones per controller. Zones 0 to 3 map to controller 0,
            ' and zone 5 maps to controller 1.
            Dim con = clsMain.Base.Hardware.Controller(i \ 4)

            DataGridViewZones.Rows(i).Cells(0).Value = z.No
            DataGridViewZones.Rows(i).Cells(1).Value = z.TempActual
            DataGridViewZones.Rows(i).Cells(2).Value = z.CurrentActual
            DataGridViewZones.Rows(i).Cells(3).Value = z.RatelevelActual

            ' Cell 4 gets the low nibble of the status word, and cells 5 to 12 get one flag each
            ' for bits 4 to 11. Example: &H13 gives 3 in cell 4, True in cell 5 and False in cells
            ' 6 to 12.
            DataGridViewZones.Rows(i).Cells(4).Value = z.RuntimeStatusWord2 And &HF
            DataGridViewZones.Rows(i).Cells(5).Value = (z.RuntimeStatusWord2 And &H10) <> 0
            DataGridViewZones.Rows(i).Cells(6).Value = (z.RuntimeStatusWord2 And &H20) <> 0
            DataGridViewZones.Rows(i).Cells(7).Value = (z.RuntimeStatusWord2 And &H40) <> 0
            DataGridViewZones.Rows(i).Cells(8).Value = (z.RuntimeStatusWord2 And &H80) <> 0
            DataGridViewZones.Rows(i).Cells(9).Value = (z.RuntimeStatusWord2 And &H100) <> 0
            DataGridViewZones.Rows(i).Cells(10).Value = (z.RuntimeStatusWord2 And &H200) <> 0
            DataGridViewZones.Rows(i).Cells(11).Value = (z.RuntimeStatusWord2 And &H400) <> 0
            DataGridViewZones.Rows(i).Cells(12).Value = (z.RuntimeStatusWord2 And &H800) <> 0

            DataGridViewZones.Rows(i).Cells(13).Value = con.HardwareVersionValue.VersionsString(True)
            DataGridViewZones.Rows(i).Cells(14).Value = con.BootloaderVersionValue.VersionsString(True)
            DataGridViewZones.Rows(i).Cells(15).Value = con.SoftwareVersionValue.VersionsString(True)

            ' A set flag turns its cell red and a clear flag turns it green. For &H13, cell 5 is
            ' red and cells 6 to 12 are green.
            DataGridViewZones.Rows(i).Cells(5).Style.BackColor = IIf((DataGridViewZones.Rows(i).Cells(5).Value), Color.Red, Color.Green)
            DataGridViewZones.Rows(i).Cells(6).Style.BackColor = IIf((DataGridViewZones.Rows(i).Cells(6).Value), Color.Red, Color.Green)
            DataGridViewZones.Rows(i).Cells(7).Style.BackColor = IIf((DataGridViewZones.Rows(i).Cells(7).Value), Color.Red, Color.Green)
            DataGridViewZones.Rows(i).Cells(8).Style.BackColor = IIf((DataGridViewZones.Rows(i).Cells(8).Value), Color.Red, Color.Green)
            DataGridViewZones.Rows(i).Cells(9).Style.BackColor = IIf((DataGridViewZones.Rows(i).Cells(9).Value), Color.Red, Color.Green)
            DataGridViewZones.Rows(i).Cells(10).Style.BackColor = IIf((DataGridViewZones.Rows(i).Cells(10).Value), Color.Red, Color.Green)
            DataGridViewZones.Rows(i).Cells(11).Style.BackColor = IIf((DataGridViewZones.Rows(i).Cells(11).Value), Color.Red, Color.Green)
            DataGridViewZones.Rows(i).Cells(12).Style.BackColor = IIf((DataGridViewZones.Rows(i).Cells(12).Value), Color.Red, Color.Green)

        Next
    End Sub

    Private Sub CheckMounts()
        Dim drives() As System.IO.DriveInfo = System.IO.DriveInfo.GetDrives()

        ' The grid is rebuilt on every tick, so drives mounted or removed since the last tick show
        ' up, such as the SD card mounted in Load.
        DataGridViewDrives.Rows.Clear()

        For Each drive In drives
            DataGridViewDrives.Rows.Add(drive.Name, drive.DriveFormat, drive.DriveType, drive.RootDirectory)
            drive = Nothing
        Next


    End Sub

    Private Sub CheckIOsOnGrid()
        ' Separate row counters for the output (i) and input (k) grids. They rely on DebugPinInfo
        ' enumerating the same pins in the same order as in Load.
        Dim i As Integer = 0
        Dim k As Integer = 0

        For Each a In hw.DebugPinInfo
            Select Case a.direction
                Case Device.IODebugInfo.eDirection.OUTPUT
                    ' LOW is grey, HIGH is green and FAILURE is red. Any other state leaves the
                    ' cell colour unchanged.
                    Select Case a.ActualOutput
                        Case Device.IODebugInfo.OutputState.LOW_Setted
                            DataGridViewOutput.Rows.Item(i).Cells(2).Style.BackColor = Color.Gainsboro
                        Case Device.IODebugInfo.OutputState.HIGH_Setted
                            DataGridViewOutput.Rows.Item(i).Cells(2).Style.BackColor = Color.Green
                        Case Device.IODebugInfo.OutputState.FAILURE
                            DataGridViewOutput.Rows.Item(i).Cells(2).Style.BackColor = Color.Red
                    End Select
                    i += 1
                Case Device.IODebugInfo.eDirection.INPUT
                    Dim val As Boolean
                    ' Bank numbers are lowered by one before they reach LinuxIo, the same as in
                    ' the output click handler. A failed read is shown in fuchsia so it is not
                    ' mistaken for a low input.
                    If Not (hw.LinuxIo.GetIOValue(a.Bank - 1, a.Bank_Offset, val)) Then
                        DataGridViewInput.Rows.Item(k).Cells(1).Style.BackColor = Color.Fuchsia
                    ElseIf val Then
                        DataGridViewInput.Rows.Item(k).Cells(1).Style.BackColor = Color.Green

                    Else

                        CType(DataGridViewInput.Rows.Item(k).Cells(1), DataGridViewTextBoxCell).Style.BackColor = Color.Red
                    End If
                    k += 1
            End Select
        Next

        DataGridViewInput.Refresh()
        DataGridViewOutput.Refresh()
    End Sub

    Private Sub DataGridViewOutput_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewOutput.CellContentClick
        Dim Grid As DataGridView = CType(sender, DataGridView)

        ' Reacts only to the button column and to data rows, which skips clicks on the header row
        ' (index -1).
        If TypeOf Grid.Columns(e.ColumnIndex) Is DataGridViewButtonColumn AndAlso e.RowIndex >= 0 Then
            ' Finds the pin by the number shown in column 0 rather than by row index.
            Dim v = hw.DebugPinInfo.FirstOrDefault(Function(x) x.Pin = Grid.Rows(e.RowIndex).Cells(0).Value)

            ' Only a pin that is HIGH goes low. LOW and FAILURE both switch it high. The stored
            ' state and the cell colour are updated right away, without waiting for the next tick.
            If v.ActualOutput = Device.IODebugInfo.OutputState.HIGH_Setted Then
                hw.LinuxIo.SetIOValue(v.Bank - 1, v.Bank_Offset, False)
                v.ActualOutput = Device.IODebugInfo.OutputState.LOW_Setted
                DataGridViewOutput.Rows(e.RowIndex).Cells(2).Style.BackColor = Color.Gainsboro
            Else
                hw.LinuxIo.SetIOValue(v.Bank - 1, v.Bank_Offset, True)
                DataGridViewOutput.Rows(e.RowIndex).Cells(2).Style.BackColor = Color.Green
                v.ActualOutput = Device.IODebugInfo.OutputState.HIGH_Setted
            End If
        End If
        DataGridViewInput.Refresh()
        DataGridViewOutput.Refresh()
    End Sub

    Private Sub SellatorButton2_Click(sender As Object, e As EventArgs) Handles SellatorButton2.Click
        SetUpLayout(True)

    End Sub

    Private Sub SellatorButton3_Click(sender As Object, e As EventArgs) Handles SellatorButton3.Click
        SetUpLayout(False)

    End Sub

    Private Sub SellatorButton4_Click(sender As Object, e As EventArgs) Handles SellatorButton4.Click
        ' The tool runs only after the user confirms. The UI thread waits until it exits.
        If clsMain.ShowMessagebox("Update Touch Config?", "Update Touch Config?", MessageBoxButtons.YesNo) = DialogResult.Yes Then

            Dim p = Process.Start(New ProcessStartInfo("/home/mxt-app/mxt-app", "--load /home/Sellator_Konfig_26_04_2021.raw") With {
                          .RedirectStandardOutput = True,
                          .RedirectStandardError = True,
                          .UseShellExecute = False})

            ' The output is read before WaitForExit, so a full pipe cannot block the tool.
            Console.WriteLine(p.StandardOutput.ReadToEnd)
            Console.WriteLine(p.StandardError.ReadToEnd)
            p.WaitForExit()

            clsMain.ShowMessagebox("Update Done", "Update Done", MessageBoxButtons.OK)
        End If
    End Sub

    Private Sub SellatorButton5_Click(sender As Object, e As EventArgs) Handles SellatorButton5.Click

        ' The steps are joined with &&, so each one runs only if the step before it succeeded. The
        ' root filesystem is remounted read-write for writing the hardware clock and running the
        ' init script, then set back to read-only.
        Dim p = Process.Start(New ProcessStartInfo("/bin/sh", "-c ' /sbin/ifconfig eth0 10.0.101.250 && /usr/bin/ntpdate -u 10.0.101.200 && /bin/mount -o remount,rw / && hwclock -w  && /etc/init.d/S42SellatorIP && /bin/mount -o remount,ro / '") With {
                     .RedirectStandardOutput = True,
                     .RedirectStandardError = True,
                     .UseShellExecute = False
                     })

        ' Both streams are read to the end before WaitForExit, so the process cannot stall on a
        ' full pipe.
        Dim outputstr As String = p.StandardOutput.ReadToEnd
        Dim errorstr = p.StandardError.ReadToEnd
        p.WaitForExit()

        Console.WriteLine(outputstr)
        Console.WriteLine(errorstr)

        ' Shows the system time after the sync chain has finished, so the user can check the
        ' result.
        clsMain.ShowMessagebox("Neue Uhrzeit: " & Now.ToLongDateString & " " & Now.ToLongTimeString, "Uhrzeit", MessageBoxButtons.OK)
    End Sub
End Class
