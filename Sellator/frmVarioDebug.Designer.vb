<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVarioDebug
    Inherits Sellator.SellatorForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.DataGridViewOutput = New System.Windows.Forms.DataGridView()
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewInput = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewDrives = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SellatorLabel3 = New Sellator.SellatorLabel()
        Me.SellatorLabel2 = New Sellator.SellatorLabel()
        Me.SellatorLabel1 = New Sellator.SellatorLabel()
        Me.SellatorButton1 = New Sellator.SellatorButton()
        Me.panIOs = New System.Windows.Forms.Panel()
        Me.SellatorButton5 = New Sellator.SellatorButton()
        Me.SellatorLabel5 = New Sellator.SellatorLabel()
        Me.chkSimulation = New Sellator.SellatorCheckBox()
        Me.SellatorLabel4 = New Sellator.SellatorLabel()
        Me.chkDebug = New Sellator.SellatorCheckBox()
        Me.SellatorButton4 = New Sellator.SellatorButton()
        Me.panDEBUG = New System.Windows.Forms.Panel()
        Me.DataGridViewExtra = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewZones = New System.Windows.Forms.DataGridView()
        Me.SellatorButton2 = New Sellator.SellatorButton()
        Me.SellatorButton3 = New Sellator.SellatorButton()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column7 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column18 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column8 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column9 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column10 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column11 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column12 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column13 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column14 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column15 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column16 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column17 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column20 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column19 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column21 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.DataGridViewOutput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridViewInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridViewDrives, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panIOs.SuspendLayout()
        Me.panDEBUG.SuspendLayout()
        CType(Me.DataGridViewExtra, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridViewZones, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DataGridViewOutput
        '
        Me.DataGridViewOutput.AllowUserToAddRows = False
        Me.DataGridViewOutput.AllowUserToDeleteRows = False
        Me.DataGridViewOutput.AllowUserToResizeColumns = False
        Me.DataGridViewOutput.AllowUserToResizeRows = False
        Me.DataGridViewOutput.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewOutput.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column2, Me.Column3})
        Me.DataGridViewOutput.Location = New System.Drawing.Point(13, 33)
        Me.DataGridViewOutput.MultiSelect = False
        Me.DataGridViewOutput.Name = "DataGridViewOutput"
        Me.DataGridViewOutput.ReadOnly = True
        Me.DataGridViewOutput.RowHeadersVisible = False
        Me.DataGridViewOutput.Size = New System.Drawing.Size(407, 176)
        Me.DataGridViewOutput.TabIndex = 1
        '
        'Column1
        '
        Me.Column1.HeaderText = "Pin"
        Me.Column1.Name = "Column1"
        Me.Column1.ReadOnly = True
        Me.Column1.Width = 60
        '
        'Column2
        '
        Me.Column2.HeaderText = "On/Off"
        Me.Column2.Name = "Column2"
        Me.Column2.ReadOnly = True
        '
        'Column3
        '
        Me.Column3.HeaderText = "Funktion"
        Me.Column3.Name = "Column3"
        Me.Column3.ReadOnly = True
        Me.Column3.Width = 150
        '
        'DataGridViewInput
        '
        Me.DataGridViewInput.AllowUserToAddRows = False
        Me.DataGridViewInput.AllowUserToDeleteRows = False
        Me.DataGridViewInput.AllowUserToResizeColumns = False
        Me.DataGridViewInput.AllowUserToResizeRows = False
        Me.DataGridViewInput.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewInput.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2})
        Me.DataGridViewInput.Location = New System.Drawing.Point(425, 33)
        Me.DataGridViewInput.MultiSelect = False
        Me.DataGridViewInput.Name = "DataGridViewInput"
        Me.DataGridViewInput.ReadOnly = True
        Me.DataGridViewInput.RowHeadersVisible = False
        Me.DataGridViewInput.Size = New System.Drawing.Size(217, 323)
        Me.DataGridViewInput.TabIndex = 2
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.HeaderText = "Pin"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        Me.DataGridViewTextBoxColumn1.Width = 60
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.HeaderText = "Funktion"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        Me.DataGridViewTextBoxColumn2.Width = 150
        '
        'DataGridViewDrives
        '
        Me.DataGridViewDrives.AllowUserToAddRows = False
        Me.DataGridViewDrives.AllowUserToDeleteRows = False
        Me.DataGridViewDrives.AllowUserToResizeColumns = False
        Me.DataGridViewDrives.AllowUserToResizeRows = False
        Me.DataGridViewDrives.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewDrives.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn3, Me.Column4, Me.Column5, Me.Column6})
        Me.DataGridViewDrives.Location = New System.Drawing.Point(13, 246)
        Me.DataGridViewDrives.MultiSelect = False
        Me.DataGridViewDrives.Name = "DataGridViewDrives"
        Me.DataGridViewDrives.ReadOnly = True
        Me.DataGridViewDrives.RowHeadersVisible = False
        Me.DataGridViewDrives.Size = New System.Drawing.Size(407, 110)
        Me.DataGridViewDrives.TabIndex = 5
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.HeaderText = "Name"
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.ReadOnly = True
        Me.DataGridViewTextBoxColumn3.Width = 120
        '
        'Column4
        '
        Me.Column4.HeaderText = "FS"
        Me.Column4.Name = "Column4"
        Me.Column4.ReadOnly = True
        Me.Column4.Width = 80
        '
        'Column5
        '
        Me.Column5.HeaderText = "Type"
        Me.Column5.Name = "Column5"
        Me.Column5.ReadOnly = True
        Me.Column5.Width = 80
        '
        'Column6
        '
        Me.Column6.HeaderText = "Mount"
        Me.Column6.Name = "Column6"
        Me.Column6.ReadOnly = True
        Me.Column6.Width = 120
        '
        'SellatorLabel3
        '
        Me.SellatorLabel3.AutoSize = True
        Me.SellatorLabel3.Location = New System.Drawing.Point(52, 225)
        Me.SellatorLabel3.Name = "SellatorLabel3"
        Me.SellatorLabel3.Size = New System.Drawing.Size(57, 13)
        Me.SellatorLabel3.TabIndex = 6
        Me.SellatorLabel3.Text = "Laufwerke"
        '
        'SellatorLabel2
        '
        Me.SellatorLabel2.AutoSize = True
        Me.SellatorLabel2.Location = New System.Drawing.Point(422, 3)
        Me.SellatorLabel2.Name = "SellatorLabel2"
        Me.SellatorLabel2.Size = New System.Drawing.Size(31, 13)
        Me.SellatorLabel2.TabIndex = 4
        Me.SellatorLabel2.Text = "Input"
        '
        'SellatorLabel1
        '
        Me.SellatorLabel1.AutoSize = True
        Me.SellatorLabel1.Location = New System.Drawing.Point(52, 3)
        Me.SellatorLabel1.Name = "SellatorLabel1"
        Me.SellatorLabel1.Size = New System.Drawing.Size(39, 13)
        Me.SellatorLabel1.TabIndex = 3
        Me.SellatorLabel1.Text = "Output"
        '
        'SellatorButton1
        '
        Me.SellatorButton1.ButtonType = Sellator.SellatorButton.eButtonType.btSmallEmpty
        Me.SellatorButton1.Checked = False
        Me.SellatorButton1.ClickDelay = 0
        Me.SellatorButton1.DesignTimeVisible = CType(0, Byte)
        Me.SellatorButton1.DesktopCompatible = CType(0, Byte)
        Me.SellatorButton1.Location = New System.Drawing.Point(712, 373)
        Me.SellatorButton1.Name = "SellatorButton1"
        Me.SellatorButton1.SendStartCurrentMeasurementEvent = False
        Me.SellatorButton1.Size = New System.Drawing.Size(60, 60)
        Me.SellatorButton1.TabIndex = 0
        Me.SellatorButton1.Text = "Ok"
        Me.SellatorButton1.UserActiveImage = Nothing
        Me.SellatorButton1.UserDisableImage = Nothing
        Me.SellatorButton1.UserPassivImage = Nothing
        '
        'panIOs
        '
        Me.panIOs.Controls.Add(Me.SellatorButton5)
        Me.panIOs.Controls.Add(Me.SellatorLabel5)
        Me.panIOs.Controls.Add(Me.chkSimulation)
        Me.panIOs.Controls.Add(Me.SellatorLabel4)
        Me.panIOs.Controls.Add(Me.chkDebug)
        Me.panIOs.Controls.Add(Me.SellatorButton4)
        Me.panIOs.Controls.Add(Me.DataGridViewOutput)
        Me.panIOs.Controls.Add(Me.SellatorLabel3)
        Me.panIOs.Controls.Add(Me.DataGridViewInput)
        Me.panIOs.Controls.Add(Me.DataGridViewDrives)
        Me.panIOs.Controls.Add(Me.SellatorLabel1)
        Me.panIOs.Controls.Add(Me.SellatorLabel2)
        Me.panIOs.Location = New System.Drawing.Point(12, 12)
        Me.panIOs.Name = "panIOs"
        Me.panIOs.Size = New System.Drawing.Size(747, 360)
        Me.panIOs.TabIndex = 7
        '
        'SellatorButton5
        '
        Me.SellatorButton5.ButtonType = Sellator.SellatorButton.eButtonType.btSmallEmpty
        Me.SellatorButton5.Checked = False
        Me.SellatorButton5.ClickDelay = 0
        Me.SellatorButton5.DesignTimeVisible = CType(0, Byte)
        Me.SellatorButton5.DesktopCompatible = CType(0, Byte)
        Me.SellatorButton5.Location = New System.Drawing.Point(648, 225)
        Me.SellatorButton5.Name = "SellatorButton5"
        Me.SellatorButton5.SendStartCurrentMeasurementEvent = False
        Me.SellatorButton5.Size = New System.Drawing.Size(60, 60)
        Me.SellatorButton5.TabIndex = 13
        Me.SellatorButton5.Text = "Uhrzeit"
        Me.SellatorButton5.UserActiveImage = Nothing
        Me.SellatorButton5.UserDisableImage = Nothing
        Me.SellatorButton5.UserPassivImage = Nothing
        '
        'SellatorLabel5
        '
        Me.SellatorLabel5.AutoSize = True
        Me.SellatorLabel5.Location = New System.Drawing.Point(649, 97)
        Me.SellatorLabel5.Name = "SellatorLabel5"
        Me.SellatorLabel5.Size = New System.Drawing.Size(55, 13)
        Me.SellatorLabel5.TabIndex = 12
        Me.SellatorLabel5.Text = "Simulation"
        '
        'chkSimulation
        '
        Me.chkSimulation.Checked = False
        Me.chkSimulation.Location = New System.Drawing.Point(648, 113)
        Me.chkSimulation.Name = "chkSimulation"
        Me.chkSimulation.Size = New System.Drawing.Size(41, 44)
        Me.chkSimulation.TabIndex = 11
        Me.chkSimulation.Text = "SellatorCheckBox1"
        '
        'SellatorLabel4
        '
        Me.SellatorLabel4.AutoSize = True
        Me.SellatorLabel4.Location = New System.Drawing.Point(649, 33)
        Me.SellatorLabel4.Name = "SellatorLabel4"
        Me.SellatorLabel4.Size = New System.Drawing.Size(39, 13)
        Me.SellatorLabel4.TabIndex = 10
        Me.SellatorLabel4.Text = "Debug"
        '
        'chkDebug
        '
        Me.chkDebug.Checked = False
        Me.chkDebug.Location = New System.Drawing.Point(648, 49)
        Me.chkDebug.Name = "chkDebug"
        Me.chkDebug.Size = New System.Drawing.Size(41, 44)
        Me.chkDebug.TabIndex = 9
        Me.chkDebug.Text = "SellatorCheckBox1"
        '
        'SellatorButton4
        '
        Me.SellatorButton4.ButtonType = Sellator.SellatorButton.eButtonType.btSmallEmpty
        Me.SellatorButton4.Checked = False
        Me.SellatorButton4.ClickDelay = 0
        Me.SellatorButton4.DesignTimeVisible = CType(0, Byte)
        Me.SellatorButton4.DesktopCompatible = CType(0, Byte)
        Me.SellatorButton4.Location = New System.Drawing.Point(648, 295)
        Me.SellatorButton4.Name = "SellatorButton4"
        Me.SellatorButton4.SendStartCurrentMeasurementEvent = False
        Me.SellatorButton4.Size = New System.Drawing.Size(60, 60)
        Me.SellatorButton4.TabIndex = 8
        Me.SellatorButton4.Text = "Touch"
        Me.SellatorButton4.UserActiveImage = Nothing
        Me.SellatorButton4.UserDisableImage = Nothing
        Me.SellatorButton4.UserPassivImage = Nothing
        '
        'panDEBUG
        '
        Me.panDEBUG.Controls.Add(Me.DataGridViewExtra)
        Me.panDEBUG.Controls.Add(Me.DataGridViewZones)
        Me.panDEBUG.Location = New System.Drawing.Point(778, 15)
        Me.panDEBUG.Name = "panDEBUG"
        Me.panDEBUG.Size = New System.Drawing.Size(747, 360)
        Me.panDEBUG.TabIndex = 8
        '
        'DataGridViewExtra
        '
        Me.DataGridViewExtra.AllowUserToAddRows = False
        Me.DataGridViewExtra.AllowUserToDeleteRows = False
        Me.DataGridViewExtra.AllowUserToResizeColumns = False
        Me.DataGridViewExtra.AllowUserToResizeRows = False
        Me.DataGridViewExtra.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewExtra.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn5, Me.DataGridViewTextBoxColumn6})
        Me.DataGridViewExtra.Location = New System.Drawing.Point(555, 3)
        Me.DataGridViewExtra.MultiSelect = False
        Me.DataGridViewExtra.Name = "DataGridViewExtra"
        Me.DataGridViewExtra.ReadOnly = True
        Me.DataGridViewExtra.RowHeadersVisible = False
        Me.DataGridViewExtra.Size = New System.Drawing.Size(170, 350)
        Me.DataGridViewExtra.TabIndex = 7
        '
        'DataGridViewTextBoxColumn5
        '
        Me.DataGridViewTextBoxColumn5.HeaderText = "Name"
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.ReadOnly = True
        Me.DataGridViewTextBoxColumn5.Width = 60
        '
        'DataGridViewTextBoxColumn6
        '
        Me.DataGridViewTextBoxColumn6.HeaderText = "Wert"
        Me.DataGridViewTextBoxColumn6.Name = "DataGridViewTextBoxColumn6"
        Me.DataGridViewTextBoxColumn6.ReadOnly = True
        Me.DataGridViewTextBoxColumn6.Width = 60
        '
        'DataGridViewZones
        '
        Me.DataGridViewZones.AllowUserToAddRows = False
        Me.DataGridViewZones.AllowUserToDeleteRows = False
        Me.DataGridViewZones.AllowUserToResizeColumns = False
        Me.DataGridViewZones.AllowUserToResizeRows = False
        Me.DataGridViewZones.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewZones.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn4, Me.Column7, Me.Column18, Me.Column8, Me.Column9, Me.Column10, Me.Column11, Me.Column12, Me.Column13, Me.Column14, Me.Column15, Me.Column16, Me.Column17, Me.Column20, Me.Column19, Me.Column21})
        Me.DataGridViewZones.Location = New System.Drawing.Point(3, 3)
        Me.DataGridViewZones.MultiSelect = False
        Me.DataGridViewZones.Name = "DataGridViewZones"
        Me.DataGridViewZones.ReadOnly = True
        Me.DataGridViewZones.RowHeadersVisible = False
        Me.DataGridViewZones.ShowCellErrors = False
        Me.DataGridViewZones.ShowCellToolTips = False
        Me.DataGridViewZones.ShowEditingIcon = False
        Me.DataGridViewZones.ShowRowErrors = False
        Me.DataGridViewZones.Size = New System.Drawing.Size(546, 350)
        Me.DataGridViewZones.TabIndex = 7
        '
        'SellatorButton2
        '
        Me.SellatorButton2.ButtonType = Sellator.SellatorButton.eButtonType.btLeft
        Me.SellatorButton2.Checked = False
        Me.SellatorButton2.ClickDelay = 0
        Me.SellatorButton2.DesignTimeVisible = CType(0, Byte)
        Me.SellatorButton2.DesktopCompatible = CType(0, Byte)
        Me.SellatorButton2.Location = New System.Drawing.Point(12, 378)
        Me.SellatorButton2.Name = "SellatorButton2"
        Me.SellatorButton2.SendStartCurrentMeasurementEvent = False
        Me.SellatorButton2.Size = New System.Drawing.Size(60, 60)
        Me.SellatorButton2.TabIndex = 9
        Me.SellatorButton2.UserActiveImage = Nothing
        Me.SellatorButton2.UserDisableImage = Nothing
        Me.SellatorButton2.UserPassivImage = Nothing
        '
        'SellatorButton3
        '
        Me.SellatorButton3.ButtonType = Sellator.SellatorButton.eButtonType.btRight
        Me.SellatorButton3.Checked = False
        Me.SellatorButton3.ClickDelay = 0
        Me.SellatorButton3.DesignTimeVisible = CType(0, Byte)
        Me.SellatorButton3.DesktopCompatible = CType(0, Byte)
        Me.SellatorButton3.Location = New System.Drawing.Point(78, 378)
        Me.SellatorButton3.Name = "SellatorButton3"
        Me.SellatorButton3.SendStartCurrentMeasurementEvent = False
        Me.SellatorButton3.Size = New System.Drawing.Size(60, 60)
        Me.SellatorButton3.TabIndex = 10
        Me.SellatorButton3.UserActiveImage = Nothing
        Me.SellatorButton3.UserDisableImage = Nothing
        Me.SellatorButton3.UserPassivImage = Nothing
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.HeaderText = "Zone"
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.ReadOnly = True
        Me.DataGridViewTextBoxColumn4.Width = 40
        '
        'Column7
        '
        Me.Column7.HeaderText = "T"
        Me.Column7.Name = "Column7"
        Me.Column7.ReadOnly = True
        Me.Column7.Width = 40
        '
        'Column18
        '
        Me.Column18.HeaderText = "I"
        Me.Column18.Name = "Column18"
        Me.Column18.ReadOnly = True
        Me.Column18.Width = 40
        '
        'Column8
        '
        Me.Column8.HeaderText = "Y"
        Me.Column8.Name = "Column8"
        Me.Column8.ReadOnly = True
        Me.Column8.Width = 40
        '
        'Column9
        '
        Me.Column9.HeaderText = "Ba"
        Me.Column9.Name = "Column9"
        Me.Column9.ReadOnly = True
        Me.Column9.Width = 40
        '
        'Column10
        '
        Me.Column10.HeaderText = "Tri"
        Me.Column10.Name = "Column10"
        Me.Column10.ReadOnly = True
        Me.Column10.Width = 40
        '
        'Column11
        '
        Me.Column11.HeaderText = "FB"
        Me.Column11.Name = "Column11"
        Me.Column11.ReadOnly = True
        Me.Column11.Width = 40
        '
        'Column12
        '
        Me.Column12.HeaderText = "Pol"
        Me.Column12.Name = "Column12"
        Me.Column12.ReadOnly = True
        Me.Column12.Width = 40
        '
        'Column13
        '
        Me.Column13.HeaderText = "AdaF"
        Me.Column13.Name = "Column13"
        Me.Column13.ReadOnly = True
        Me.Column13.Width = 40
        '
        'Column14
        '
        Me.Column14.HeaderText = "KB"
        Me.Column14.Name = "Column14"
        Me.Column14.ReadOnly = True
        Me.Column14.Width = 40
        '
        'Column15
        '
        Me.Column15.HeaderText = "Can"
        Me.Column15.Name = "Column15"
        Me.Column15.ReadOnly = True
        Me.Column15.Width = 40
        '
        'Column16
        '
        Me.Column16.HeaderText = "PF"
        Me.Column16.Name = "Column16"
        Me.Column16.ReadOnly = True
        Me.Column16.Width = 40
        '
        'Column17
        '
        Me.Column17.HeaderText = "KTY"
        Me.Column17.Name = "Column17"
        Me.Column17.ReadOnly = True
        Me.Column17.Width = 40
        '
        'Column20
        '
        Me.Column20.HeaderText = "Hard"
        Me.Column20.Name = "Column20"
        Me.Column20.ReadOnly = True
        Me.Column20.Width = 40
        '
        'Column19
        '
        Me.Column19.HeaderText = "Boot"
        Me.Column19.Name = "Column19"
        Me.Column19.ReadOnly = True
        Me.Column19.Width = 60
        '
        'Column21
        '
        Me.Column21.HeaderText = "Soft"
        Me.Column21.Name = "Column21"
        Me.Column21.ReadOnly = True
        Me.Column21.Width = 60
        '
        'frmVarioDebug
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1506, 441)
        Me.ControlBox = False
        Me.Controls.Add(Me.SellatorButton3)
        Me.Controls.Add(Me.SellatorButton2)
        Me.Controls.Add(Me.panDEBUG)
        Me.Controls.Add(Me.panIOs)
        Me.Controls.Add(Me.SellatorButton1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmVarioDebug"
        Me.Text = "frmVarioDebug"
        CType(Me.DataGridViewOutput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridViewInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridViewDrives, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panIOs.ResumeLayout(False)
        Me.panIOs.PerformLayout()
        Me.panDEBUG.ResumeLayout(False)
        CType(Me.DataGridViewExtra, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridViewZones, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents SellatorButton1 As SellatorButton
    Friend WithEvents DataGridViewOutput As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridViewInput As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SellatorLabel1 As SellatorLabel
    Friend WithEvents SellatorLabel2 As SellatorLabel
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewDrives As System.Windows.Forms.DataGridView
    Friend WithEvents SellatorLabel3 As SellatorLabel
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents panIOs As System.Windows.Forms.Panel
    Friend WithEvents panDEBUG As System.Windows.Forms.Panel
    Friend WithEvents SellatorButton2 As SellatorButton
    Friend WithEvents SellatorButton3 As SellatorButton
    Friend WithEvents DataGridViewZones As System.Windows.Forms.DataGridView
    Friend WithEvents SellatorButton4 As SellatorButton
    Friend WithEvents DataGridViewExtra As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridViewTextBoxColumn5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SellatorLabel5 As SellatorLabel
    Friend WithEvents chkSimulation As SellatorCheckBox
    Friend WithEvents SellatorLabel4 As SellatorLabel
    Friend WithEvents chkDebug As SellatorCheckBox
    Friend WithEvents SellatorButton5 As SellatorButton
    Friend WithEvents DataGridViewTextBoxColumn4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column18 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column8 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column9 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column10 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column11 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column12 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column13 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column14 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column15 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column16 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column17 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column20 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column19 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column21 As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
