' Drives a firmware bootloader on an I2C slave device through a serial-attached bridge. A boot
' file of hex text records is parsed into an enter record, numbered flash-block records, a
' checksum record and an exit record. The buttons send these to the slave in the order enter,
' blocks, checksum, exit. Each record goes out through WriteToSlave, which frames it with
' SendCommand, and MSComm1_OnComm decodes the reply frame byte by byte into RxBuffer. After each
' record the slave's one-byte status is read back with ReadBootErrorCode, and every wait polls
' DoEvents until WaitTimer sets the shared Timeout flag.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing

Friend Class BootLoader
	Inherits System.Windows.Forms.Form

	Const WriteDelay As Short = 50 'Delay in msec between writes to flash blocks

	Dim TotalBlocks As Short 'Will be 512 for a 32K part
	''' <summary>
	''' FileParser fills this: indexes 0 to RecordNum-3 hold the block records in file order,
	''' RecordNum-2 the checksum record and RecordNum-1 the exit record. Each is a hex string whose
	''' characters 21-24 give the block number.
	''' </summary>
	Dim BootloaderRecords(512) As String 'Contains the uP code in ASCII format
	''' <summary>
	''' Byte form of each record, one row per record index, filled by FileParser from the same hex
	''' text.
	''' </summary>
	Dim BootloaderPackets(511, 78) As Object 'Contains the device bootloader code in Bytes
	Dim StatusText As String 'A String used for status messages
	''' <summary>
	''' Hex bytes of the reply being received, each followed by "-". It is cleared when a new 0xFF
	''' start byte arrives, and ReadFromSlave logs it.
	''' </summary>
	Dim InputText As String 'A String for temporary storage incoming messages
	''' <summary>
	''' The first 20 hex characters of the file, which EnterBootloader sends as 10 bytes.
	''' </summary>
	Dim EnterBootloaderRecord As String
	Dim ExitBootloaderRecord As String
	Dim ChecksumRecord As String
	''' <summary>
	''' Block numbers read from the first and last block records; CmdWriteBlock rejects numbers
	''' outside this range.
	''' </summary>
	Dim StartBlock As Short
	Dim EndBlock As Short
	Dim ChecksumBlock As Short
	''' <summary>
	''' Count of CR-terminated records after the enter line; the block records are indexes 0 to
	''' RecordNum-3.
	''' </summary>
	Dim RecordNum As Short
	Dim DataPointer As Integer 'used to parse the Command recordsfrom the file
	Dim BootFileText As String 'used to parse the Command recordsfrom the file
	Dim EventObject As Integer

	Dim TxBuffer(85) As Byte 'Transmit Buffer used to message to and fro device
	Dim RxBuffer(85) As Byte 'Receive Buffer
	Dim DataArray(85) As Byte
	Dim DataCount As Short

	''' <summary>
	''' SendCommand sets this so that OnComm can reject a reply frame whose command byte differs.
	''' </summary>
	Dim LastSentCommand As Byte

	Dim RxData() As Byte
	Dim StateEnterBootloader As Byte
	Dim Result As Integer
	''' <summary>
	''' Receive state used by MSComm1_OnComm: 0 waits for 0xFF, 1 expects 0x01, 2 reads the length,
	''' 3 the echoed command, 4 the payload and 5 the checksum.
	''' </summary>
	Dim StateMachine As Short


	''' <summary>
	''' DataReceived counts payload bytes against DataCount, and BufferPointer is the next free slot
	''' in RxBuffer; both restart at each frame.
	''' </summary>
	Dim DataReceived As Byte
	Dim BufferPointer As Byte
	''' <summary>
	''' Running sum of the received bytes after 0xFF; only its low 8 bits are compared with the
	''' frame's checksum byte.
	''' </summary>
	Dim Checksum As Integer
	Dim BootErrorCode As Byte
	''' <summary>
	''' OnComm sets this when a checksum-valid frame arrives, and SendCommand's wait loop ends on it
	''' or on Timeout.
	''' </summary>
	Dim ResponseReceived As Boolean
	Dim FlagFileParsing As Boolean
	''' <summary>
	''' WaitTimer_Tick sets this. Delay and SendCommand both clear it, start WaitTimer and poll it,
	''' so the two waits share one timer.
	''' </summary>
	Dim Timeout As Boolean
	Dim FlagBootloaderEntered As Boolean

	''' <summary>
	''' I2C address of the target, 0x38 at load and changeable from NumericUpDown1.
	''' </summary>
	Dim GbSlaveAddress As Byte

	''' <summary>
	''' Runs the full sequence: enter, block records in file order, checksum, exit. A failed block
	''' write returns at once, with no checksum or exit sent. A failed enter or checksum skips the
	''' remaining steps. Runtime errors go to the status bar through the error label.
	''' </summary>
	Private Sub CmdAuto_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdAuto.Click
		Dim i As Short
		Dim BootError As Byte
		On Error GoTo CmdAuto_Click_Error

		TextBox1.AppendText(">Autoload All " & ControlChars.CrLf)

		If MSComm1.PortOpen = False Then
			StatusBar.Items(0).Text = "Port Not Open"
			StatusBar.Refresh()
			Exit Sub
		End If

		If FlagFileParsing = False Then
			StatusBar.Items(0).Text = "No Valid Boot File Open"
			StatusBar.Refresh()
			Exit Sub
		End If

		'Enter Bootloader
		TextBox1.AppendText("Start Bootloader " & ControlChars.CrLf)
		If EnterBootloader() = 0 Then

			'Program Each Block
			While i <= RecordNum - 3
				' i starts at 0 because VB zero-initialises locals. Characters 21-24 are the block
				' number in hex, so "01FF" gives 511.
				Dim BlockNumber As UInt32 = Val("&H" & Mid(BootloaderRecords(i), 21, 4))
				' WriteBlock takes the record index i, not the block number.
				If WriteBlock(i) = 1 Then
					Exit Sub
				Else
					' The loop ends at the last block record, or earlier if a record carrying
					' EndBlock's number is written first.
					If BlockNumber = EndBlock Then
						Exit While
					End If
				End If
				i = i + 1
			End While

			'Write BootData Checksum
			If WriteChecksum() = 0 Then

				'Exit Bootloader
				TextBox1.AppendText("Exit Bootloader " & ControlChars.CrLf)
				' Reached only after the checksum record was accepted.
				BootError = ExitBootloader()
				If BootError = 0 Then StatusBar.Items(0).Text = "Bootload Successful" : StatusBar.Refresh()
			End If

		End If

CmdAuto_Click_Exit:
		Exit Sub
CmdAuto_Click_Error:
		StatusBar.Items(0).Text = Err.Description
		Resume CmdAuto_Click_Exit

	End Sub

	''' <summary>
	''' Sends only the enter record; EnterBootloader shows its own result in the status bar.
	''' </summary>
	Private Sub CmdEnterBootLoader_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdEnterBootLoader.Click
		Dim BootError As Byte
		On Error GoTo CmdEnterBL_Click_Error
		TextBox1.AppendText(">Enter Bootloader" & ControlChars.CrLf)

		If MSComm1.PortOpen = False Then
			StatusBar.Items(0).Text = "Port Not Open"
			Exit Sub
		End If

		If FlagFileParsing = False Then
			StatusBar.Items(0).Text = "No Valid Boot File Open"
			StatusBar.Refresh()
			Exit Sub
		End If

		BootError = EnterBootloader()

CmdEnterBL_Click_Exit:
		Exit Sub
CmdEnterBL_Click_Error:
		StatusBar.Items(0).Text = Err.Description
		Resume CmdEnterBL_Click_Exit

	End Sub

	''' <summary>
	''' Sends only the exit record; ExitBootloader reports success or the verify error itself.
	''' </summary>
	Private Sub CmdExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdExit.Click
		Dim BootError As Byte
		On Error GoTo CmdExit_Click_Error
		TextBox1.AppendText(">Exit & Reset " & ControlChars.CrLf)

		If MSComm1.PortOpen = False Then
			StatusBar.Items(0).Text = "Port Not Open"
			Exit Sub
		End If

		If FlagFileParsing = False Then
			StatusBar.Items(0).Text = "No Valid Boot File Open"
			StatusBar.Refresh()
			Exit Sub
		End If

		BootError = ExitBootloader()

CmdExit_Click_Exit:
		Exit Sub
CmdExit_Click_Error:
		StatusBar.Items(0).Text = Err.Description
		Resume CmdExit_Click_Exit

	End Sub

	''' <summary>
	''' Reads the slave's status byte into BootErrorCode, where it stays until the next read.
	''' </summary>
	Private Sub CmdReadErrorCode_Click()
		If ReadBootErrorCode(BootErrorCode) = 0 Then

		End If

	End Sub

	''' <summary>
	''' Sends the parsed checksum record on its own, without an enter or exit record.
	''' </summary>
	Private Sub CmdWrChecksum_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdWrChecksum.Click
		Dim i As Short
		Dim BootError As Byte
		On Error GoTo CmdWrChecksum_Click_Error
		TextBox1.AppendText(">Write Checksum Blk " & ControlChars.CrLf)

		If MSComm1.PortOpen = False Then
			StatusBar.Items(0).Text = "Port Not Open"
			StatusBar.Refresh()
			Exit Sub
		End If

		If FlagFileParsing = False Then
			StatusBar.Items(0).Text = "No Valid Boot File Open"
			StatusBar.Refresh()
			Exit Sub
		End If

		'Find last block
		While i < EndBlock
			Dim BlockNumber As UInt32 = Val("&H" & Mid(BootloaderRecords(i), 21, 4))
			If BlockNumber = EndBlock Then
				Exit While
			End If
			i = i + 1
		End While
		BootError = WriteChecksum()

CmdWrChecksum_Click_Exit:
		Exit Sub
CmdWrChecksum_Click_Error:
		StatusBar.Items(0).Text = Err.Description
		Resume CmdWrChecksum_Click_Exit

	End Sub

	''' <summary>
	''' Writes one block chosen by its hex number in TxtBlock, then sends the exit record. No enter
	''' record is sent here, so the slave must already have accepted one.
	''' </summary>
	Private Sub CmdWriteBlock_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdWriteBlock.Click
		Dim i As Short
		Dim Block As Short
		Dim BlockNumber As UInt32
		Dim BootError As Byte
		On Error GoTo CmdWrBlock_Click_Error
		TextBox1.AppendText(">Write Block " & ControlChars.CrLf)

		If MSComm1.PortOpen = False Then
			StatusBar.Items(0).Text = "Port Not Open"
			Exit Sub
		End If

		If FlagFileParsing = False Then
			StatusBar.Items(0).Text = "No Valid Boot File Open"
			StatusBar.Refresh()
			Exit Sub
		End If

		' The text is read as hex, so "1F" selects block 31.
		Block = Val("&H" & TxtBlock.Text)

		If Block < StartBlock Or Block > EndBlock Then
			MsgBox("Enter Block Number within range")
			Exit Sub
		End If

		If FlagFileParsing = False Then
			StatusBar.Items(0).Text = "No Valid Boot File Open"
			StatusBar.Refresh()
			Exit Sub

		End If


		'Find Block Index in the Data Packets Array
		'Run Through each record until we find the blocknum
		While i <= RecordNum - 3
			' A linear search maps the typed block number to the index of the record that carries
			' it.
			BlockNumber = Val("&H" & Mid(BootloaderRecords(i), 21, 4))
			If BlockNumber = Block Then
				Exit While
			End If
			i = i + 1
		End While

		' i passes RecordNum-3 only when no block record matched.
		If i > RecordNum - 3 Then
			MsgBox("Block Does Not Appear in Download File")
			Exit Sub
		End If

		If WriteBlock(i) = 0 Then
			TextBox1.AppendText("Exit Bootloader " & ControlChars.CrLf)
			BootError = ExitBootloader()
			If BootError = 0 Then StatusBar.Items(0).Text = "Write Successful" : StatusBar.Refresh()
		End If

CmdWrBlock_Click_Exit:
		Exit Sub
CmdWrBlock_Click_Error:
		StatusBar.Items(0).Text = Err.Description
		Resume CmdWrBlock_Click_Exit

	End Sub

	''' <summary>
	''' The port is closed before End, which ends the process without raising further form events.
	''' </summary>
	Public Sub ExitMenu_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ExitMenu.Click
		If MSComm1.PortOpen = True Then
			MSComm1.PortOpen = False
		End If

		End
	End Sub


	Private Sub BootLoader_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		'Initialize Global Variables
		GbSlaveAddress = &H38

		'Initialize the form
		ComboSerialPort.SelectedIndex = 0
		CmdSerialPort.Text = "Open Port"
		ToolTip1.SetToolTip(CmdSerialPort, "Open the port")

		StatusBar.Items(0).Text = "TEST"
		StatusBar.Items(1).Text = "No Serial Port"
		StatusBar.Items(2).Text = "NEW Label"

		WaitTimer.Enabled = False

		FlagBootloaderEntered = False

		'Setup the port
		MSComm1.CommPort = 1
		' 19200 baud, no parity, 8 data bits and 1 stop bit. InputLen 1 with RThreshold 1 makes
		' OnComm fire for each received byte, and Input returns one character.
		MSComm1.Settings = "19200,N,8,1"
		MSComm1.InputLen = 1
		MSComm1.RThreshold = 1

	End Sub

	''' <summary>
	''' The button caption doubles as the open/closed state. CommPort is the combo index plus 1, so
	''' index 0 is COM1.
	''' </summary>
	Private Sub CmdSerialPort_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdSerialPort.Click
		If CmdSerialPort.Text = "Open Port" Then
			MSComm1.CommPort = ComboSerialPort.SelectedIndex + 1
			MSComm1.PortOpen = True
			StatusBar.Items(1).Text = "OPEN"
			CmdSerialPort.Text = "Close Port"
			ToolTip1.SetToolTip(CmdSerialPort, "Close the port")
			ComboSerialPort.Enabled = False
			Select Case ComboSerialPort.SelectedIndex
				Case 0
					StatusBar.Items(1).Text = "COM1"
				Case 1
					StatusBar.Items(1).Text = "COM2"
				Case 2
					StatusBar.Items(1).Text = "COM3"
				Case 3
					StatusBar.Items(1).Text = "COM4"
			End Select
		Else
			If MSComm1.PortOpen = True Then
				MSComm1.PortOpen = False
			End If
			StatusBar.Items(1).Text = "CLOSE"
			CmdSerialPort.Text = "Open Port"
			ToolTip1.SetToolTip(CmdSerialPort, "Open the port")
			ComboSerialPort.Enabled = True
		End If
		StatusBar.Refresh()
	End Sub

	Private Sub BootLoader_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
		If MSComm1.PortOpen = True Then
			MSComm1.PortOpen = False
		End If

		End
	End Sub

	Private Sub FileOpenMenu_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		If CommonDialog1Open.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
			OpenBootFile(CommonDialog1Open.FileName)
		End If
	End Sub

	''' <summary>
	''' Reads the boot file's text into BootFileText, shows its path and parses it.
	''' </summary>
	Friend Sub OpenBootFile(ByVal FileName As String)
		BootFileText = System.IO.File.ReadAllText(FileName)
		LblFileName.Text = FileName
		FileParser()
	End Sub

	''' <summary>
	''' Accepts the file only if it starts with "FF". On any format error it clears FlagFileParsing,
	''' which every send button checks before talking to the port.
	''' </summary>
	Private Sub FileParser()
		Dim BlockNumber As Short
		Dim RecordBytes() As Byte
		Dim i, j As Short

		TxtStartBlock.Text = ""
		TxtEndBlock.Text = ""
		TxtChecksum.Text = ""
		TxtFlashSize.Text = ""

		' Clears old records so that a shorter new file leaves none of them behind.
		For i = 0 To 511
			BootloaderRecords(i) = ""
		Next i


		If Mid(BootFileText, 1, 2) <> "FF" Then
			FlagFileParsing = False
			Exit Sub
		End If


		EnterBootloaderRecord = Mid(BootFileText, 1, 20)

		' Mid is 1-based: characters 1-20 are the enter record, and 21-22 are skipped as its line
		' break, so the first block record starts at 23.
		DataPointer = 23
		RecordNum = 0
		'Read the hex file and store each record in the bootloader array
		While DataPointer < Len(BootFileText)
			'Looking for a CR at the end of a Data Record
			If Asc(Mid(BootFileText, DataPointer, 1)) = 13 Then
				'Locate Start of next record
				RecordNum = RecordNum + 1
				' Skips CR and LF. The next record must begin with "F", otherwise the file is
				' rejected unless the text ends there.
				DataPointer = DataPointer + 2
				If Mid(BootFileText, DataPointer, 1) <> "F" Or Mid(BootFileText, DataPointer, 1) <> "F" Then
					If DataPointer < Len(BootFileText) Then
						FlagFileParsing = False
						Exit Sub
					End If
				End If
			End If
			' Characters are appended one at a time; the CR is never stored because DataPointer
			' has already moved past it.
			BootloaderRecords(RecordNum) = BootloaderRecords(RecordNum) & Mid(BootFileText, DataPointer, 1)
			DataPointer = DataPointer + 1
		End While


		For i = 0 To RecordNum - 1
			RecordBytes = Utilities.HexToBytes(BootloaderRecords(i))
			For j = LBound(RecordBytes) To UBound(RecordBytes)
				BootloaderPackets(i, j) = RecordBytes(j)
			Next
		Next i

		' The exit and checksum records are found by position alone, so the file must end with
		' them. For example, an enter line, 3 block lines, a checksum line and an exit line, each
		' ending in CRLF, give RecordNum 5: blocks at 0-2, checksum at 3, exit at 4.
		ExitBootloaderRecord = BootloaderRecords(RecordNum - 1)
		ChecksumRecord = BootloaderRecords(RecordNum - 2)

		'Enter device Bootload Records and check for potential errors
		StartBlock = Val("&H" & Mid(BootloaderRecords(0), 21, 4))
		EndBlock = Val("&H" & Mid(BootloaderRecords(RecordNum - 3), 21, 4))

		LblRange.Text = "Range: " & Hex(StartBlock) & " - " & Hex(EndBlock)

		TxtStartBlock.Text = Hex(StartBlock)
		TxtEndBlock.Text = Hex(EndBlock)
		' Characters 149-152 of the checksum record, which are bytes 74 and 75 of its 78.
		TxtChecksum.Text = Mid(BootloaderRecords(RecordNum - 2), 149, 4)

		' The checksum record's block number picks the flash size label; any number other than
		' these four leaves the label blank.
		BlockNumber = Val("&H" & Mid(BootloaderRecords(RecordNum - 2), 21, 4))
		If BlockNumber = 511 Then
			TxtFlashSize.Text = "32K"
		ElseIf BlockNumber = 255 Then
			TxtFlashSize.Text = "16K"
		ElseIf BlockNumber = 127 Then
			TxtFlashSize.Text = "8K"
		ElseIf BlockNumber = 63 Then
			TxtFlashSize.Text = "4K"
		End If


		FlagFileParsing = True

	End Sub



	''' <summary>
	''' Waits DelayMs without freezing the form by pumping messages until WaitTimer_Tick sets
	''' Timeout. OnComm can still run during the wait.
	''' </summary>
	Sub Delay(ByVal DelayMs As Integer)
		WaitTimer.Interval = DelayMs
		Timeout = False
		WaitTimer.Enabled = True

		Do
			Application.DoEvents()
		Loop Until Timeout

	End Sub

	''' <summary>
	''' Decodes a reply frame FF 01 len cmd data chk. Here len counts cmd plus data, and chk is the
	''' low byte of the sum of 01, len, cmd and data. For example, FF 01 02 83 00 86 leaves 00 in
	''' RxBuffer(0) and sets ResponseReceived.
	''' </summary>
	Private Sub MSComm1_OnComm(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MSComm1.OnComm
		Dim InputValue As Byte
		Dim InputString As String
		'Character received 
		If MSComm1.CommEvent = 2 Then
			InputString = MSComm1.Input
			InputValue = Asc(Mid(InputString, 1, 1))
			InputText = InputText & Hex(InputValue) & "-"
			Select Case StateMachine
				Case 0
					If InputValue = &HFF Then
						InputText = ""
						InputText = InputText & Hex(InputValue) & "-"
						Checksum = 0
						StateMachine = 1
					End If
				Case 1
					If InputValue = 1 Then
						StateMachine = 2
						Checksum = Checksum + InputValue
					Else
						StateMachine = 0
					End If
				Case 2
					' The payload count excludes the command byte.
					DataCount = InputValue - 1
					Checksum = Checksum + InputValue
					StateMachine = 3
					BufferPointer = 0
					DataReceived = 0
				Case 3
					' A frame for a different command resets the state machine to 0 and is
					' ignored.
					If InputValue = LastSentCommand Then
						StateMachine = 4
						Checksum = Checksum + InputValue
					Else
						StateMachine = 0
						StatusBar.Items(0).Text = "Communication Error"
						StatusBar.Refresh()
					End If
				Case 4
					RxBuffer(BufferPointer) = InputValue
					Checksum = Checksum + InputValue
					BufferPointer = BufferPointer + 1
					DataReceived = DataReceived + 1
					If DataReceived = DataCount Then StateMachine = 5
				Case 5
					' This is the sum mod 256 via Int. On a mismatch the error is shown, but
					' ResponseReceived stays False, so the sender waits until its timeout.
					If InputValue = Checksum - (Int(Checksum / 256) * 256) Then
						' Stopping the timer keeps a later tick from setting Timeout after this
						' reply.
						WaitTimer.Enabled = False
						ResponseReceived = True
					Else
						StatusBar.Items(0).Text = "Communication Error"
						StatusBar.Refresh()
					End If
					StateMachine = 0
					DataReceived = 0
					BufferPointer = 0
					Checksum = 0
			End Select
		End If
	End Sub

	''' <summary>
	''' Disabling the timer on the first tick makes each Enabled = True give exactly one timeout.
	''' </summary>
	Private Sub WaitTimer_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles WaitTimer.Tick
		WaitTimer.Enabled = False
		Timeout = True
	End Sub
	''' <summary>
	''' Returns 0 and sets ErrorCode from the slave's first byte on success. Returns 1 on failure,
	''' with ErrorCode unchanged.
	''' </summary>
	Function ReadBootErrorCode(ByRef ErrorCode As Byte) As Byte
		Dim Data(1) As Byte
		Data(0) = 0
		ReadBootErrorCode = ReadFromSlave(GbSlaveAddress, Data, 1)
		If ReadBootErrorCode = 1 Then Exit Function
		ErrorCode = Data(0)
		ReadBootErrorCode = 0

	End Function

	''' <summary>
	''' Frames a slave write for the bridge as address, byte count, then the bytes, and sends it as
	''' command 0x83. Returns 1 on timeout or when the bridge's first reply byte is 0xFF, and 0 when
	''' it is 0x00. A 78-byte record gives DataCount 80 and an 85-byte frame, which fits TxBuffer.
	''' </summary>
	Function WriteToSlave(ByVal SlaveAddress As Byte, ByRef SourceData() As Byte, ByVal ByteCount As Integer) As Byte
		Dim i As Integer 'Byte counter
		Dim Data(85) As Byte
		Dim Response As Byte

		Data(0) = SlaveAddress
		Data(1) = CByte(ByteCount)
		For i = 0 To ByteCount - 1
			Data(i + 2) = SourceData(i)
		Next i

		' SendCommand appends each sent byte in hex to this prefix before logging it.
		StatusText = "Send to Bridge "
		Response = SendCommand(&H83, ByteCount + 2, Data)
		If Response = 1 Then
			WriteToSlave = 1
		ElseIf Response = 0 Then
			If RxBuffer(0) = &HFF Then
				WriteToSlave = 1
				StatusBar.Items(0).Text = "Write Error"
				StatusBar.Refresh()
			ElseIf RxBuffer(0) = 0 Then
				WriteToSlave = 0
			End If
		End If

	End Function

	''' <summary>
	''' Asks the bridge, with command 0x84, to read ByteCount bytes from SlaveAddress. The reply
	''' echoes the address and count in RxBuffer(0) and RxBuffer(1), followed by the bytes. Returns
	''' 1 if the first byte is 0xFF or the echo doesn't match.
	''' </summary>
	Function ReadFromSlave(ByVal SlaveAddress As Byte, ByRef DestData() As Byte, ByVal ByteCount As Integer) As Byte
		'send command to the bridge
		Dim i As Integer
		Dim Data(2) As Byte
		Dim Response As Byte
		Data(0) = SlaveAddress
		Data(1) = ByteCount
		StatusText = "Command Bridge to Provide Status "

		' For address 0x38 and one byte, the frame sent is FF 01 03 84 38 01 C1.
		Response = SendCommand(&H84, 2, Data)
		If Response = 1 Then
			ReadFromSlave = 1
		Else
			StatusText = "Bridge Response: " + InputText + vbCrLf
			TextBox1.AppendText(StatusText)
			If RxBuffer(0) = &HFF Then
				ReadFromSlave = 1
				StatusBar.Items(0).Text = "Read Error"
				StatusBar.Refresh()
			ElseIf RxBuffer(0) = SlaveAddress And RxBuffer(1) = ByteCount Then
				For i = 0 To ByteCount - 1
					DestData(i) = RxBuffer(i + 2)
				Next i
				ReadFromSlave = 0
			Else
				ReadFromSlave = 1
				StatusBar.Items(0).Text = "Read Error"
				StatusBar.Refresh()
			End If
		End If

	End Function

	''' <summary>
	''' Builds FF 01 (DataCount+1) Command data chk in TxBuffer and writes it to the port. It then
	''' pumps messages until OnComm accepts a reply or 5 s pass. Returns 0 on a reply, with its
	''' payload left in RxBuffer, or 1 on timeout.
	''' </summary>
	Function SendCommand(ByVal Command As Byte, ByVal DataCount As Byte, ByRef CommandBuffer() As Byte) As Byte
		Dim i As Byte
		Dim Checksum As Short
		Dim TxString As String
		TxBuffer(0) = &HFF
		TxBuffer(1) = 1
		TxBuffer(2) = CByte(DataCount + 1)
		TxBuffer(3) = Command
		LastSentCommand = Command

		If DataCount <> 0 Then
			For i = 0 To DataCount - 1
				TxBuffer(i + 4) = CommandBuffer(i)
			Next i
		End If

		Checksum = 0
		' Sums TxBuffer(1) through TxBuffer(DataCount+3), skipping the 0xFF start byte, just as
		' OnComm does for replies.
		For i = 0 To DataCount + 2
			Checksum = Checksum + TxBuffer(i + 1)
		Next i

		TxBuffer(DataCount + 4) = Checksum - (Int(Checksum / 256) * 256)
		TxString = ""
		For i = 0 To DataCount + 4
			' Each byte becomes one character of the output string.
			TxString = TxString & Chr(TxBuffer(i))
			StatusText = StatusText & Hex(TxBuffer(i)) & " "
		Next i

		MSComm1.Output = TxString

		TextBox1.AppendText(StatusText & vbCrLf)
		TextBox1.Refresh()

		WaitTimer.Interval = 5000
		Timeout = False
		ResponseReceived = False
		WaitTimer.Enabled = True

		Do
			Application.DoEvents()
		Loop Until ResponseReceived Or Timeout

		If Timeout = True Then
			StatusBar.Items(0).Text = "Communication Timeout"
			StatusBar.Refresh()
			SendCommand = 1
		ElseIf ResponseReceived = True Then
			SendCommand = 0
		End If
	End Function
	''' <summary>
	''' RecordIndex is an index into BootloaderRecords, not the block number held inside the record.
	''' </summary>
	Function WriteBlock(ByVal RecordIndex As Short) As Byte
		' Sends the 78-byte record, waits WriteDelay ms, then reads the status byte. Any of bits
		' 0x04, 0x08, 0x10, 0x40 or 0x80 (mask 0xDC) means failure, reported by the first matching
		' bit in the order below. Returns 0 only when none is set.
		Dim Response As Byte

		Dim BlockNum As UInt32 = Val("&H" & Mid(BootloaderRecords(RecordIndex), 21, 4))
		Dim BlockNumberStr As String = Mid(BootloaderRecords(RecordIndex), 21, 4)


		StatusBar.Items(0).Text = "Writing Block " & BlockNumberStr & "..."
		StatusBar.Refresh()

		StatusText = "Attempting to Write Block " & Mid(BootloaderRecords(RecordIndex), 21, 4) & vbCrLf & BootloaderRecords(RecordIndex) & vbCrLf
		TextBox1.AppendText(StatusText)

		Dim Data() As Byte = Utilities.HexToBytes(BootloaderRecords(RecordIndex))
		Response = WriteToSlave(GbSlaveAddress, Data, 78)
		If Response = 1 Then
			WriteBlock = 1
			Exit Function
		Else
			Delay(WriteDelay)
			If ReadBootErrorCode(BootErrorCode) = 0 Then
				' For example, status 0x24 has 0x04 set, so it shows "Verification Failed" and
				' returns 1. Status 0x20 alone passes.
				If (BootErrorCode And &HDC) <> 0 Then
					WriteBlock = 1
					If (BootErrorCode And &H4) = &H4 Then
						StatusBar.Items(0).Text = "Verification Failed"
						StatusBar.Refresh()
					ElseIf (BootErrorCode And &H8) = &H8 Then
						StatusBar.Items(0).Text = "Block Write Protected"
						StatusBar.Refresh()
					ElseIf (BootErrorCode And &H40) = &H40 Then
						StatusBar.Items(0).Text = "Invalid Key Error"
						StatusBar.Refresh()
					ElseIf (BootErrorCode And &H10) = &H10 Then
						StatusBar.Items(0).Text = "Comm Checksum Error"
						StatusBar.Refresh()
					ElseIf (BootErrorCode And &H80) = &H80 Then
						StatusBar.Items(0).Text = "Invalid Command Error"
						StatusBar.Refresh()
					End If
				Else
					StatusBar.Items(0).Text = "Write Block " & BlockNumberStr & " Successful"
					StatusBar.Refresh()
					WriteBlock = 0
				End If
			Else
				WriteBlock = 1
			End If
		End If
	End Function

	''' <summary>
	''' Same send, wait and status check as WriteBlock, using the parsed checksum record.
	''' </summary>
	Function WriteChecksum() As Byte
		Dim Response As Byte
		StatusBar.Items(0).Text = "Writing Checksum..."
		StatusBar.Refresh()
		StatusText = "Attempting to Write Checksum Record " & ChecksumRecord & vbCrLf
		TextBox1.AppendText(StatusText)
		Dim Data() As Byte = Utilities.HexToBytes(ChecksumRecord)
		Response = WriteToSlave(GbSlaveAddress, Data, 78)
		If Response = 1 Then
			WriteChecksum = 1
		Else
			Delay(WriteDelay)
			If ReadBootErrorCode(BootErrorCode) = 0 Then
				If (BootErrorCode And &HDC) <> 0 Then
					WriteChecksum = 1
					If (BootErrorCode And &H4) = &H4 Then
						StatusBar.Items(0).Text = "Verification Failed"
						StatusBar.Refresh()
					ElseIf (BootErrorCode And &H8) = &H8 Then
						StatusBar.Items(0).Text = "Block Write Protected"
						StatusBar.Refresh()
					ElseIf (BootErrorCode And &H40) = &H40 Then
						StatusBar.Items(0).Text = "Invalid Key Error"
						StatusBar.Refresh()
					ElseIf (BootErrorCode And &H10) = &H10 Then
						StatusBar.Items(0).Text = "Comm Checksum Error"
						StatusBar.Refresh()
					ElseIf (BootErrorCode And &H80) = &H80 Then
						StatusBar.Items(0).Text = "Invalid Command Error"
						StatusBar.Refresh()
					End If
				Else
					StatusBar.Items(0).Text = "Write Checksum Successful"
					StatusBar.Refresh()
					WriteChecksum = 0
				End If
			Else
				WriteChecksum = 1
			End If
		End If
	End Function

	''' <summary>
	''' Sends the 10-byte enter record. Success is status bit 0x20, tested before the error bits, so
	''' 0x20 wins even if an error bit is also set.
	''' </summary>
	Function EnterBootloader() As Byte
		Dim Response As Byte

		StatusBar.Items(0).Text = "Entering Bootloader..."
		StatusBar.Refresh()
		Dim Data() As Byte = Utilities.HexToBytes(EnterBootloaderRecord)
		Response = WriteToSlave(GbSlaveAddress, Data, 10)
		If Response = 1 Then
			EnterBootloader = 1
		Else
			Delay(WriteDelay)
			If ReadBootErrorCode(BootErrorCode) = 0 Then
				If (BootErrorCode And &H20) = &H20 Then
					StatusBar.Items(0).Text = "Enter Bootloader Successful"
					StatusBar.Refresh()
					EnterBootloader = 0
				ElseIf (BootErrorCode And &H80) = &H80 Then
					StatusBar.Items(0).Text = "Invalid Command Error"
					StatusBar.Refresh()
					EnterBootloader = 1
				ElseIf (BootErrorCode And &H40) = &H40 Then
					StatusBar.Items(0).Text = "Invalid Key Error"
					StatusBar.Refresh()
					EnterBootloader = 1
				ElseIf (BootErrorCode And &H10) = &H10 Then
					StatusBar.Items(0).Text = "Comm Checksum Error"
					StatusBar.Refresh()
					EnterBootloader = 1
				Else
					StatusBar.Items(0).Text = "Error Enter Bootloader"
					StatusBar.Refresh()
					EnterBootloader = 1
				End If
			Else
				EnterBootloader = 1
			End If
		End If
	End Function

	''' <summary>
	''' Sends the 10-byte exit record and waits 100 ms. Status bit 0x01 counts as success and 0x02
	''' as an image verify error.
	''' </summary>
	Function ExitBootloader() As Byte
		Dim Response As Byte
		StatusBar.Items(0).Text = "Completing Bootloader Operation..."
		StatusBar.Refresh()
		Dim Data() As Byte = Utilities.HexToBytes(ExitBootloaderRecord)
		Response = WriteToSlave(GbSlaveAddress, Data, 10)
		If Response = 1 Then
			ExitBootloader = 1
		Else
			Delay(100)

			If ReadBootErrorCode(BootErrorCode) = 0 Then
				If (BootErrorCode And &H1) = &H1 Then
					StatusBar.Items(0).Text = "Boot Completed Ok"
					StatusBar.Refresh()
					ExitBootloader = 0
				ElseIf (BootErrorCode And &H2) = &H2 Then
					StatusBar.Items(0).Text = "Image Verify Error"
					StatusBar.Refresh()
					ExitBootloader = 1
				Else
					StatusBar.Items(0).Text = "Error Exit Bootloader"
					StatusBar.Refresh()
					ExitBootloader = 1
				End If
			Else
				ExitBootloader = 1
			End If
		End If
	End Function


	''' <summary>
	''' Every later exchange uses the new address, since each caller passes GbSlaveAddress.
	''' </summary>
	Private Sub NumericUpDown1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDown1.ValueChanged
		GbSlaveAddress = Convert.ToByte(NumericUpDown1.Value)
	End Sub

End Class
