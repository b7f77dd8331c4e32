Option Strict Off
Option Explicit On
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class BootLoader
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		AddHandler FileOpenMenu.Click, AddressOf FileOpenMenu_Click
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents CmdAuto As System.Windows.Forms.Button
	Public WithEvents CmdExit As System.Windows.Forms.Button
	Public WithEvents CmdWrChecksum As System.Windows.Forms.Button
	Public WithEvents CmdEnterBootLoader As System.Windows.Forms.Button
	Public WithEvents CmdWriteBlock As System.Windows.Forms.Button
	Public WithEvents TxtBlock As System.Windows.Forms.TextBox
	Public WithEvents LblRange As System.Windows.Forms.Label
	Public WithEvents Frame3 As System.Windows.Forms.GroupBox
	Public WithEvents TxtStartBlock As System.Windows.Forms.TextBox
	Public WithEvents TxtEndBlock As System.Windows.Forms.TextBox
	Public WithEvents TxtChecksum As System.Windows.Forms.TextBox
	Public WithEvents TxtFlashSize As System.Windows.Forms.TextBox
	Public WithEvents LblFileName As System.Windows.Forms.Label
	Public WithEvents Label4 As System.Windows.Forms.Label
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents Label5 As System.Windows.Forms.Label
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	Public WithEvents ComboSerialPort As System.Windows.Forms.ComboBox
	Public WithEvents CmdSerialPort As System.Windows.Forms.Button
	Public WithEvents Frame2 As System.Windows.Forms.GroupBox
	Public CommonDialog1Open As System.Windows.Forms.OpenFileDialog
	Public WithEvents MSComm1 As AxMSCommLib.AxMSComm
	Public WithEvents WaitTimer As System.Windows.Forms.Timer
	Public WithEvents _StatusBar_Panel1 As System.Windows.Forms.ToolStripStatusLabel
	Public WithEvents _StatusBar_Panel2 As System.Windows.Forms.ToolStripStatusLabel
	Public WithEvents _StatusBar_Panel3 As System.Windows.Forms.ToolStripStatusLabel
	Public WithEvents StatusBar As System.Windows.Forms.StatusStrip
	Public WithEvents FileOpenMenu As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents ExitMenu As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents FileMenu As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BootLoader))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.CmdAuto = New System.Windows.Forms.Button
		Me.CmdExit = New System.Windows.Forms.Button
		Me.CmdWrChecksum = New System.Windows.Forms.Button
		Me.CmdEnterBootLoader = New System.Windows.Forms.Button
		Me.CmdWriteBlock = New System.Windows.Forms.Button
		Me.TxtBlock = New System.Windows.Forms.TextBox
		Me.Frame3 = New System.Windows.Forms.GroupBox
		Me.LblRange = New System.Windows.Forms.Label
		Me.Frame1 = New System.Windows.Forms.GroupBox
		Me.TxtStartBlock = New System.Windows.Forms.TextBox
		Me.TxtEndBlock = New System.Windows.Forms.TextBox
		Me.TxtChecksum = New System.Windows.Forms.TextBox
		Me.TxtFlashSize = New System.Windows.Forms.TextBox
		Me.LblFileName = New System.Windows.Forms.Label
		Me.Label4 = New System.Windows.Forms.Label
		Me.Label3 = New System.Windows.Forms.Label
		Me.Label2 = New System.Windows.Forms.Label
		Me.Label1 = New System.Windows.Forms.Label
		Me.Label5 = New System.Windows.Forms.Label
		Me.Frame2 = New System.Windows.Forms.GroupBox
		Me.ComboSerialPort = New System.Windows.Forms.ComboBox
		Me.CmdSerialPort = New System.Windows.Forms.Button
		Me.MSComm1 = New AxMSCommLib.AxMSComm
		Me.CommonDialog1Open = New System.Windows.Forms.OpenFileDialog
		Me.WaitTimer = New System.Windows.Forms.Timer(Me.components)
		Me.StatusBar = New System.Windows.Forms.StatusStrip
		Me._StatusBar_Panel1 = New System.Windows.Forms.ToolStripStatusLabel
		Me._StatusBar_Panel2 = New System.Windows.Forms.ToolStripStatusLabel
		Me._StatusBar_Panel3 = New System.Windows.Forms.ToolStripStatusLabel
		Me.MainMenu1 = New System.Windows.Forms.MenuStrip
		Me.FileMenu = New System.Windows.Forms.ToolStripMenuItem
		Me.FileOpenMenu = New System.Windows.Forms.ToolStripMenuItem
		Me.ExitMenu = New System.Windows.Forms.ToolStripMenuItem
		Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown
		Me.Label6 = New System.Windows.Forms.Label
		Me.Label7 = New System.Windows.Forms.Label
		Me.TextBox1 = New System.Windows.Forms.TextBox
		Me.Frame3.SuspendLayout()
		Me.Frame1.SuspendLayout()
		Me.Frame2.SuspendLayout()
		CType(Me.MSComm1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.StatusBar.SuspendLayout()
		Me.MainMenu1.SuspendLayout()
		CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'CmdAuto
		'
		Me.CmdAuto.BackColor = System.Drawing.SystemColors.Control
		Me.CmdAuto.Cursor = System.Windows.Forms.Cursors.Default
		Me.CmdAuto.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.CmdAuto.ForeColor = System.Drawing.SystemColors.ControlText
		Me.CmdAuto.Location = New System.Drawing.Point(157, 24)
		Me.CmdAuto.Name = "CmdAuto"
		Me.CmdAuto.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.CmdAuto.Size = New System.Drawing.Size(121, 25)
		Me.CmdAuto.TabIndex = 21
		Me.CmdAuto.Text = "Auto"
		Me.ToolTip1.SetToolTip(Me.CmdAuto, "Do a full automatic bootload")
		Me.CmdAuto.UseVisualStyleBackColor = False
		'
		'CmdExit
		'
		Me.CmdExit.BackColor = System.Drawing.SystemColors.Control
		Me.CmdExit.Cursor = System.Windows.Forms.Cursors.Default
		Me.CmdExit.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.CmdExit.ForeColor = System.Drawing.SystemColors.ControlText
		Me.CmdExit.Location = New System.Drawing.Point(157, 88)
		Me.CmdExit.Name = "CmdExit"
		Me.CmdExit.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.CmdExit.Size = New System.Drawing.Size(121, 25)
		Me.CmdExit.TabIndex = 20
		Me.CmdExit.Text = "Exit And Reset"
		Me.ToolTip1.SetToolTip(Me.CmdExit, "Verify Flash and Exit bootloader")
		Me.CmdExit.UseVisualStyleBackColor = False
		'
		'CmdWrChecksum
		'
		Me.CmdWrChecksum.BackColor = System.Drawing.SystemColors.Control
		Me.CmdWrChecksum.Cursor = System.Windows.Forms.Cursors.Default
		Me.CmdWrChecksum.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.CmdWrChecksum.ForeColor = System.Drawing.SystemColors.ControlText
		Me.CmdWrChecksum.Location = New System.Drawing.Point(8, 88)
		Me.CmdWrChecksum.Name = "CmdWrChecksum"
		Me.CmdWrChecksum.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.CmdWrChecksum.Size = New System.Drawing.Size(121, 25)
		Me.CmdWrChecksum.TabIndex = 19
		Me.CmdWrChecksum.Text = "Write Checksum"
		Me.ToolTip1.SetToolTip(Me.CmdWrChecksum, "Write User code checksum")
		Me.CmdWrChecksum.UseVisualStyleBackColor = False
		'
		'CmdEnterBootLoader
		'
		Me.CmdEnterBootLoader.BackColor = System.Drawing.SystemColors.Control
		Me.CmdEnterBootLoader.Cursor = System.Windows.Forms.Cursors.Default
		Me.CmdEnterBootLoader.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.CmdEnterBootLoader.ForeColor = System.Drawing.SystemColors.ControlText
		Me.CmdEnterBootLoader.Location = New System.Drawing.Point(8, 24)
		Me.CmdEnterBootLoader.Name = "CmdEnterBootLoader"
		Me.CmdEnterBootLoader.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.CmdEnterBootLoader.Size = New System.Drawing.Size(121, 25)
		Me.CmdEnterBootLoader.TabIndex = 18
		Me.CmdEnterBootLoader.Text = "Enter Bootloader"
		Me.ToolTip1.SetToolTip(Me.CmdEnterBootLoader, "Enter Bootload mode")
		Me.CmdEnterBootLoader.UseVisualStyleBackColor = False
		'
		'CmdWriteBlock
		'
		Me.CmdWriteBlock.BackColor = System.Drawing.SystemColors.Control
		Me.CmdWriteBlock.Cursor = System.Windows.Forms.Cursors.Default
		Me.CmdWriteBlock.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.CmdWriteBlock.ForeColor = System.Drawing.SystemColors.ControlText
		Me.CmdWriteBlock.Location = New System.Drawing.Point(8, 56)
		Me.CmdWriteBlock.Name = "CmdWriteBlock"
		Me.CmdWriteBlock.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.CmdWriteBlock.Size = New System.Drawing.Size(121, 25)
		Me.CmdWriteBlock.TabIndex = 17
		Me.CmdWriteBlock.Text = "Write Block"
		Me.ToolTip1.SetToolTip(Me.CmdWriteBlock, "Program a single block")
		Me.CmdWriteBlock.UseVisualStyleBackColor = False
		'
		'TxtBlock
		'
		Me.TxtBlock.AcceptsReturn = True
		Me.TxtBlock.BackColor = System.Drawing.SystemColors.Window
		Me.TxtBlock.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.TxtBlock.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.TxtBlock.ForeColor = System.Drawing.SystemColors.WindowText
		Me.TxtBlock.Location = New System.Drawing.Point(144, 59)
		Me.TxtBlock.MaxLength = 0
		Me.TxtBlock.Name = "TxtBlock"
		Me.TxtBlock.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.TxtBlock.Size = New System.Drawing.Size(41, 20)
		Me.TxtBlock.TabIndex = 16
		Me.ToolTip1.SetToolTip(Me.TxtBlock, "Block Number to Write")
		'
		'Frame3
		'
		Me.Frame3.BackColor = System.Drawing.SystemColors.Control
		Me.Frame3.Controls.Add(Me.CmdAuto)
		Me.Frame3.Controls.Add(Me.CmdExit)
		Me.Frame3.Controls.Add(Me.CmdWrChecksum)
		Me.Frame3.Controls.Add(Me.CmdEnterBootLoader)
		Me.Frame3.Controls.Add(Me.CmdWriteBlock)
		Me.Frame3.Controls.Add(Me.TxtBlock)
		Me.Frame3.Controls.Add(Me.LblRange)
		Me.Frame3.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Frame3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame3.Location = New System.Drawing.Point(16, 24)
		Me.Frame3.Name = "Frame3"
		Me.Frame3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame3.Size = New System.Drawing.Size(302, 130)
		Me.Frame3.TabIndex = 15
		Me.Frame3.TabStop = False
		Me.Frame3.Text = "Bootload Operations"
		'
		'LblRange
		'
		Me.LblRange.BackColor = System.Drawing.SystemColors.Control
		Me.LblRange.Cursor = System.Windows.Forms.Cursors.Default
		Me.LblRange.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.LblRange.ForeColor = System.Drawing.SystemColors.ControlText
		Me.LblRange.Location = New System.Drawing.Point(192, 59)
		Me.LblRange.Name = "LblRange"
		Me.LblRange.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.LblRange.Size = New System.Drawing.Size(104, 22)
		Me.LblRange.TabIndex = 22
		'
		'Frame1
		'
		Me.Frame1.BackColor = System.Drawing.SystemColors.Control
		Me.Frame1.Controls.Add(Me.TxtStartBlock)
		Me.Frame1.Controls.Add(Me.TxtEndBlock)
		Me.Frame1.Controls.Add(Me.TxtChecksum)
		Me.Frame1.Controls.Add(Me.TxtFlashSize)
		Me.Frame1.Controls.Add(Me.LblFileName)
		Me.Frame1.Controls.Add(Me.Label4)
		Me.Frame1.Controls.Add(Me.Label3)
		Me.Frame1.Controls.Add(Me.Label2)
		Me.Frame1.Controls.Add(Me.Label1)
		Me.Frame1.Controls.Add(Me.Label5)
		Me.Frame1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame1.Location = New System.Drawing.Point(343, 24)
		Me.Frame1.Name = "Frame1"
		Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame1.Size = New System.Drawing.Size(305, 158)
		Me.Frame1.TabIndex = 4
		Me.Frame1.TabStop = False
		Me.Frame1.Text = "Bootload File Details"
		'
		'TxtStartBlock
		'
		Me.TxtStartBlock.AcceptsReturn = True
		Me.TxtStartBlock.BackColor = System.Drawing.SystemColors.Control
		Me.TxtStartBlock.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.TxtStartBlock.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.TxtStartBlock.ForeColor = System.Drawing.SystemColors.WindowText
		Me.TxtStartBlock.Location = New System.Drawing.Point(240, 24)
		Me.TxtStartBlock.MaxLength = 0
		Me.TxtStartBlock.Name = "TxtStartBlock"
		Me.TxtStartBlock.ReadOnly = True
		Me.TxtStartBlock.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.TxtStartBlock.Size = New System.Drawing.Size(49, 20)
		Me.TxtStartBlock.TabIndex = 8
		'
		'TxtEndBlock
		'
		Me.TxtEndBlock.AcceptsReturn = True
		Me.TxtEndBlock.BackColor = System.Drawing.SystemColors.Control
		Me.TxtEndBlock.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.TxtEndBlock.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.TxtEndBlock.ForeColor = System.Drawing.SystemColors.WindowText
		Me.TxtEndBlock.Location = New System.Drawing.Point(240, 48)
		Me.TxtEndBlock.MaxLength = 0
		Me.TxtEndBlock.Name = "TxtEndBlock"
		Me.TxtEndBlock.ReadOnly = True
		Me.TxtEndBlock.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.TxtEndBlock.Size = New System.Drawing.Size(49, 20)
		Me.TxtEndBlock.TabIndex = 7
		'
		'TxtChecksum
		'
		Me.TxtChecksum.AcceptsReturn = True
		Me.TxtChecksum.BackColor = System.Drawing.SystemColors.Control
		Me.TxtChecksum.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.TxtChecksum.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.TxtChecksum.ForeColor = System.Drawing.SystemColors.WindowText
		Me.TxtChecksum.Location = New System.Drawing.Point(80, 48)
		Me.TxtChecksum.MaxLength = 0
		Me.TxtChecksum.Name = "TxtChecksum"
		Me.TxtChecksum.ReadOnly = True
		Me.TxtChecksum.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.TxtChecksum.Size = New System.Drawing.Size(49, 20)
		Me.TxtChecksum.TabIndex = 6
		'
		'TxtFlashSize
		'
		Me.TxtFlashSize.AcceptsReturn = True
		Me.TxtFlashSize.BackColor = System.Drawing.SystemColors.Control
		Me.TxtFlashSize.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.TxtFlashSize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.TxtFlashSize.ForeColor = System.Drawing.SystemColors.WindowText
		Me.TxtFlashSize.Location = New System.Drawing.Point(80, 24)
		Me.TxtFlashSize.MaxLength = 0
		Me.TxtFlashSize.Name = "TxtFlashSize"
		Me.TxtFlashSize.ReadOnly = True
		Me.TxtFlashSize.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.TxtFlashSize.Size = New System.Drawing.Size(49, 20)
		Me.TxtFlashSize.TabIndex = 5
		'
		'LblFileName
		'
		Me.LblFileName.BackColor = System.Drawing.SystemColors.Control
		Me.LblFileName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.LblFileName.Cursor = System.Windows.Forms.Cursors.Default
		Me.LblFileName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.LblFileName.ForeColor = System.Drawing.SystemColors.ControlText
		Me.LblFileName.Location = New System.Drawing.Point(16, 96)
		Me.LblFileName.Name = "LblFileName"
		Me.LblFileName.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.LblFileName.Size = New System.Drawing.Size(273, 47)
		Me.LblFileName.TabIndex = 13
		'
		'Label4
		'
		Me.Label4.BackColor = System.Drawing.SystemColors.Control
		Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label4.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label4.Location = New System.Drawing.Point(8, 25)
		Me.Label4.Name = "Label4"
		Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label4.Size = New System.Drawing.Size(65, 17)
		Me.Label4.TabIndex = 12
		Me.Label4.Text = "Flash Size"
		Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'Label3
		'
		Me.Label3.BackColor = System.Drawing.SystemColors.Control
		Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label3.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label3.Location = New System.Drawing.Point(8, 49)
		Me.Label3.Name = "Label3"
		Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label3.Size = New System.Drawing.Size(65, 17)
		Me.Label3.TabIndex = 11
		Me.Label3.Text = "Checksum"
		Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'Label2
		'
		Me.Label2.BackColor = System.Drawing.SystemColors.Control
		Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label2.Location = New System.Drawing.Point(160, 49)
		Me.Label2.Name = "Label2"
		Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label2.Size = New System.Drawing.Size(73, 17)
		Me.Label2.TabIndex = 10
		Me.Label2.Text = "End Block"
		Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'Label1
		'
		Me.Label1.BackColor = System.Drawing.SystemColors.Control
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label1.Location = New System.Drawing.Point(160, 25)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(73, 17)
		Me.Label1.TabIndex = 9
		Me.Label1.Text = "Start Block"
		Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'Label5
		'
		Me.Label5.BackColor = System.Drawing.SystemColors.Control
		Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label5.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label5.Location = New System.Drawing.Point(16, 80)
		Me.Label5.Name = "Label5"
		Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label5.Size = New System.Drawing.Size(65, 17)
		Me.Label5.TabIndex = 14
		Me.Label5.Text = "File Name"
		'
		'Frame2
		'
		Me.Frame2.BackColor = System.Drawing.SystemColors.Control
		Me.Frame2.Controls.Add(Me.ComboSerialPort)
		Me.Frame2.Controls.Add(Me.CmdSerialPort)
		Me.Frame2.Controls.Add(Me.MSComm1)
		Me.Frame2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame2.Location = New System.Drawing.Point(16, 160)
		Me.Frame2.Name = "Frame2"
		Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame2.Size = New System.Drawing.Size(302, 65)
		Me.Frame2.TabIndex = 1
		Me.Frame2.TabStop = False
		Me.Frame2.Text = "Serial Port"
		'
		'ComboSerialPort
		'
		Me.ComboSerialPort.BackColor = System.Drawing.SystemColors.Window
		Me.ComboSerialPort.Cursor = System.Windows.Forms.Cursors.Default
		Me.ComboSerialPort.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.ComboSerialPort.ForeColor = System.Drawing.SystemColors.WindowText
		Me.ComboSerialPort.Items.AddRange(New Object() {"COM1", "COM2", "COM3", "COM4"})
		Me.ComboSerialPort.Location = New System.Drawing.Point(16, 24)
		Me.ComboSerialPort.Name = "ComboSerialPort"
		Me.ComboSerialPort.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ComboSerialPort.Size = New System.Drawing.Size(89, 22)
		Me.ComboSerialPort.TabIndex = 3
		Me.ComboSerialPort.Text = "00"
		'
		'CmdSerialPort
		'
		Me.CmdSerialPort.BackColor = System.Drawing.SystemColors.Control
		Me.CmdSerialPort.Cursor = System.Windows.Forms.Cursors.Default
		Me.CmdSerialPort.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.CmdSerialPort.ForeColor = System.Drawing.SystemColors.ControlText
		Me.CmdSerialPort.Location = New System.Drawing.Point(136, 24)
		Me.CmdSerialPort.Name = "CmdSerialPort"
		Me.CmdSerialPort.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.CmdSerialPort.Size = New System.Drawing.Size(105, 25)
		Me.CmdSerialPort.TabIndex = 2
		Me.CmdSerialPort.Text = "Open Port"
		Me.CmdSerialPort.UseVisualStyleBackColor = False
		'
		'MSComm1
		'
		Me.MSComm1.Enabled = True
		Me.MSComm1.Location = New System.Drawing.Point(264, 8)
		Me.MSComm1.Name = "MSComm1"
		Me.MSComm1.OcxState = CType(resources.GetObject("MSComm1.OcxState"), System.Windows.Forms.AxHost.State)
		Me.MSComm1.Size = New System.Drawing.Size(38, 38)
		Me.MSComm1.TabIndex = 27
		'
		'WaitTimer
		'
		Me.WaitTimer.Enabled = True
		Me.WaitTimer.Interval = 20
		'
		'StatusBar
		'
		Me.StatusBar.AllowItemReorder = True
		Me.StatusBar.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.StatusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._StatusBar_Panel1, Me._StatusBar_Panel2, Me._StatusBar_Panel3})
		Me.StatusBar.Location = New System.Drawing.Point(0, 422)
		Me.StatusBar.Name = "StatusBar"
		Me.StatusBar.Size = New System.Drawing.Size(660, 25)
		Me.StatusBar.TabIndex = 0
		Me.StatusBar.Text = "statusBar"
		'
		'_StatusBar_Panel1
		'
		Me._StatusBar_Panel1.BorderSides = CType(((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
						Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
						Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom) _
						Or System.Windows.Forms.ToolStripStatusLabelBorderSides.None), System.Windows.Forms.ToolStripStatusLabelBorderSides)
		Me._StatusBar_Panel1.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
		Me._StatusBar_Panel1.Margin = New System.Windows.Forms.Padding(0)
		Me._StatusBar_Panel1.Name = "_StatusBar_Panel1"
		Me._StatusBar_Panel1.Size = New System.Drawing.Size(345, 25)
		Me._StatusBar_Panel1.Spring = True
		Me._StatusBar_Panel1.Text = "Panel1"
		Me._StatusBar_Panel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me._StatusBar_Panel1.ToolTipText = "Port Status"
		'
		'_StatusBar_Panel2
		'
		Me._StatusBar_Panel2.AutoSize = False
		Me._StatusBar_Panel2.BorderSides = CType(((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
						Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
						Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom) _
						Or System.Windows.Forms.ToolStripStatusLabelBorderSides.None), System.Windows.Forms.ToolStripStatusLabelBorderSides)
		Me._StatusBar_Panel2.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
		Me._StatusBar_Panel2.Margin = New System.Windows.Forms.Padding(0)
		Me._StatusBar_Panel2.Name = "_StatusBar_Panel2"
		Me._StatusBar_Panel2.Size = New System.Drawing.Size(150, 25)
		'
		'_StatusBar_Panel3
		'
		Me._StatusBar_Panel3.AutoSize = False
		Me._StatusBar_Panel3.BorderSides = CType(((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
						Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
						Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom) _
						Or System.Windows.Forms.ToolStripStatusLabelBorderSides.None), System.Windows.Forms.ToolStripStatusLabelBorderSides)
		Me._StatusBar_Panel3.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
		Me._StatusBar_Panel3.Margin = New System.Windows.Forms.Padding(0)
		Me._StatusBar_Panel3.Name = "_StatusBar_Panel3"
		Me._StatusBar_Panel3.Size = New System.Drawing.Size(150, 25)
		Me._StatusBar_Panel3.ToolTipText = "Serial Port"
		'
		'MainMenu1
		'
		Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileMenu})
		Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
		Me.MainMenu1.Name = "MainMenu1"
		Me.MainMenu1.Size = New System.Drawing.Size(660, 24)
		Me.MainMenu1.TabIndex = 28
		'
		'FileMenu
		'
		Me.FileMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileOpenMenu, Me.ExitMenu})
		Me.FileMenu.Name = "FileMenu"
		Me.FileMenu.Size = New System.Drawing.Size(35, 20)
		Me.FileMenu.Text = "&File"
		'
		'FileOpenMenu
		'
		Me.FileOpenMenu.Name = "FileOpenMenu"
		Me.FileOpenMenu.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
		Me.FileOpenMenu.Size = New System.Drawing.Size(151, 22)
		Me.FileOpenMenu.Text = "&Open"
		'
		'ExitMenu
		'
		Me.ExitMenu.Name = "ExitMenu"
		Me.ExitMenu.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
		Me.ExitMenu.Size = New System.Drawing.Size(151, 22)
		Me.ExitMenu.Text = "E&xit"
		'
		'NumericUpDown1
		'
		Me.NumericUpDown1.Hexadecimal = True
		Me.NumericUpDown1.Increment = New Decimal(New Integer() {2, 0, 0, 0})
		Me.NumericUpDown1.Location = New System.Drawing.Point(506, 189)
		Me.NumericUpDown1.Maximum = New Decimal(New Integer() {127, 0, 0, 0})
		Me.NumericUpDown1.Minimum = New Decimal(New Integer() {2, 0, 0, 0})
		Me.NumericUpDown1.Name = "NumericUpDown1"
		Me.NumericUpDown1.Size = New System.Drawing.Size(63, 20)
		Me.NumericUpDown1.TabIndex = 29
		Me.NumericUpDown1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
		Me.NumericUpDown1.Value = New Decimal(New Integer() {56, 0, 0, 0})
		'
		'Label6
		'
		Me.Label6.BackColor = System.Drawing.SystemColors.Control
		Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label6.Location = New System.Drawing.Point(356, 187)
		Me.Label6.Name = "Label6"
		Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label6.Size = New System.Drawing.Size(134, 36)
		Me.Label6.TabIndex = 25
		Me.Label6.Text = "Destination I2C Addr (7-Bit format)"
		'
		'Label7
		'
		Me.Label7.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label7.Location = New System.Drawing.Point(13, 228)
		Me.Label7.Name = "Label7"
		Me.Label7.Size = New System.Drawing.Size(541, 44)
		Me.Label7.TabIndex = 30
		Me.Label7.Text = resources.GetString("Label7.Text")
		'
		'TextBox1
		'
		Me.TextBox1.AcceptsReturn = True
		Me.TextBox1.Location = New System.Drawing.Point(16, 284)
		Me.TextBox1.Multiline = True
		Me.TextBox1.Name = "TextBox1"
		Me.TextBox1.ReadOnly = True
		Me.TextBox1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both
		Me.TextBox1.Size = New System.Drawing.Size(632, 126)
		Me.TextBox1.TabIndex = 32
		Me.TextBox1.TabStop = False
		Me.TextBox1.Text = "generic"
		Me.TextBox1.WordWrap = False
		'
		'BootLoader
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(660, 447)
		Me.Controls.Add(Me.TextBox1)
		Me.Controls.Add(Me.Label7)
		Me.Controls.Add(Me.NumericUpDown1)
		Me.Controls.Add(Me.Frame3)
		Me.Controls.Add(Me.Frame1)
		Me.Controls.Add(Me.Frame2)
		Me.Controls.Add(Me.StatusBar)
		Me.Controls.Add(Me.Label6)
		Me.Controls.Add(Me.MainMenu1)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(3, 42)
		Me.Name = "BootLoader"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "I2C BootLoader Host"
		Me.Frame3.ResumeLayout(False)
		Me.Frame3.PerformLayout()
		Me.Frame1.ResumeLayout(False)
		Me.Frame1.PerformLayout()
		Me.Frame2.ResumeLayout(False)
		CType(Me.MSComm1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.StatusBar.ResumeLayout(False)
		Me.StatusBar.PerformLayout()
		Me.MainMenu1.ResumeLayout(False)
		Me.MainMenu1.PerformLayout()
		CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
	Public WithEvents Label6 As System.Windows.Forms.Label
	Friend WithEvents Label7 As System.Windows.Forms.Label
	Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
#End Region
End Class
