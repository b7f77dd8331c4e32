Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports I2C_Bootloader
Imports Xunit

''' <summary>
''' Drives the BootLoader form through its buttons, COM1 being one end of a socat pseudo-terminal pair
''' with the bridge stand-in on the other. The form is never closed: its FormClosed handler ends the process.
''' </summary>
Public Class BootLoaderTests
	Implements IDisposable

	Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
	Private ReadOnly Form As New BootLoader()
	Private Socat As Process

	Public Sub New()
		Directory.CreateDirectory(Folder)
		Form.Show()
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Form.MSComm1.PortOpen = False
		Form.Hide()
		If Socat IsNot Nothing Then Socat.Kill() : Socat.WaitForExit()
		Directory.Delete(Folder, True)
	End Sub

	Private ReadOnly Property Status As String
		Get
			Return Form.StatusBar.Items(0).Text
		End Get
	End Property

	''' <summary>Makes the pseudo-terminal pair, points COM1 at one end and returns the other.</summary>
	Private Function Pty() As String
		Dim Device = Path.Combine(Folder, "device")
		Socat = Process.Start("socat", $"pty,raw,echo=0,link={Folder}/host pty,raw,echo=0,link={Device}")
		While Not File.Exists(Device) OrElse Not File.Exists(Folder & "/host")
			Thread.Sleep(20)
		End While
		Environment.SetEnvironmentVariable("MSCOMM_PORT1", Folder & "/host")
		Return Device
	End Function

	''' <summary>Runs the bridge stand-in (its target at Address), loads a boot file of blocks 0 to 2 and opens COM1.</summary>
	Private Sub Connect(Optional Address As String = "38")
		Dim Device = Pty()
		Dim Bridge = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "I2CBridge.exe")
		Dim Runner As New Thread(Sub() AppDomain.CurrentDomain.ExecuteAssembly(Bridge, {Device, Address})) With {.IsBackground = True}
		Runner.Start()
		Form.OpenBootFile(BootFile(0, 1, 2))
		Form.CmdSerialPort.PerformClick()
	End Sub

	''' <summary>
	''' Writes the enter record, the blocks (64 data bytes each), the checksum record of a 32K part (block
	''' 1FF, its last two bytes the sum of the blocks' data) and the exit record, each line ending CR LF.
	''' </summary>
	Private Function BootFile(ParamArray Blocks() As Integer) As String
		Dim Text = "FF380001020304050607" & vbCrLf
		Dim ImageSum = 0
		For Each Block In Blocks
			Dim Data(63) As Byte
			For j = 0 To 63
				Data(j) = CByte((Block * 7 + j + 1) And &HFF)
				ImageSum += Data(j)
			Next
			Text &= Record(Block, Data)
		Next
		Dim Last(63) As Byte
		Last(62) = CByte(ImageSum >> 8 And &HFF)
		Last(63) = CByte(ImageSum And &HFF)
		Dim FileName = Path.Combine(Folder, "image.boot")
		File.WriteAllText(FileName, Text & Record(&H1FF, Last) & "FF3B0001020304050607" & vbCrLf)
		Return FileName
	End Function

	Private Shared Function Record(Block As Integer, Data() As Byte) As String
		Return "FF390001020304050607" & Block.ToString("X4") & BitConverter.ToString(Data).Replace("-", "") &
			(Data.Sum(Function(b) CInt(b)) And &HFFFF).ToString("X4") & vbCrLf
	End Function

	<Fact>
	Public Sub OpenFileFillsRangeChecksumAndFlashSize()
		Dim FileName = BootFile(0, 1, 2)
		Form.OpenBootFile(FileName)
		Assert.Equal(FileName, Form.LblFileName.Text)
		Assert.Equal("Range: 0 - 2", Form.LblRange.Text)
		Assert.Equal({"0", "2", "1DA0", "32K"}, {Form.TxtStartBlock.Text, Form.TxtEndBlock.Text, Form.TxtChecksum.Text, Form.TxtFlashSize.Text})
	End Sub

	<Fact>
	Public Sub ButtonsNeedAnOpenPortAndABootFileStartingWithFF()
		Form.CmdAuto.PerformClick()
		Assert.Equal("Port Not Open", Status)
		Pty()
		Form.CmdSerialPort.PerformClick()
		File.WriteAllText(Path.Combine(Folder, "bad.boot"), "00380001020304050607" & vbCrLf)
		Form.OpenBootFile(Path.Combine(Folder, "bad.boot"))
		Form.CmdAuto.PerformClick()
		Assert.Equal("No Valid Boot File Open", Status)
	End Sub

	<Fact>
	Public Sub OpenAndClosePort()
		Pty()
		Form.CmdSerialPort.PerformClick()
		Assert.True(Form.MSComm1.PortOpen)
		Assert.Equal({"COM1", "Close Port"}, {Form.StatusBar.Items(1).Text, Form.CmdSerialPort.Text})
		Form.CmdSerialPort.PerformClick()
		Assert.False(Form.MSComm1.PortOpen)
		Assert.Equal({"CLOSE", "Open Port"}, {Form.StatusBar.Items(1).Text, Form.CmdSerialPort.Text})
	End Sub

	<Fact>
	Public Sub EnterBootloader()
		Connect()
		Form.CmdEnterBootLoader.PerformClick()
		Assert.Equal("Enter Bootloader Successful", Status)
	End Sub

	<Fact>
	Public Sub SlaveAddressIsTheOneSet()
		Connect("22")
		Form.CmdEnterBootLoader.PerformClick()
		Assert.Equal("Write Error", Status)
		Form.NumericUpDown1.Value = &H22
		Form.CmdEnterBootLoader.PerformClick()
		Assert.Equal("Enter Bootloader Successful", Status)
	End Sub

	<Fact>
	Public Sub AutoBootloadsBlocksFromZero()
		Connect()
		Form.CmdAuto.PerformClick()
		Assert.Equal("Bootload Successful", Status)
	End Sub

	<Fact>
	Public Sub WriteBlockRewritesTheLastBlock()
		Connect()
		Form.OpenBootFile(BootFile(4, 5, &H30))
		Form.CmdAuto.PerformClick()
		Form.CmdEnterBootLoader.PerformClick()
		Dim Shown As New List(Of String)
		AddHandler Form.StatusBar.Items(0).TextChanged, Sub() Shown.Add(Status)
		Form.TxtBlock.Text = "30"
		Form.CmdWriteBlock.PerformClick()
		Assert.Equal("Write Successful", Status)
		Assert.Contains("Write Block 0030 Successful", Shown)
	End Sub

	<Fact>
	Public Sub WriteChecksum()
		Connect()
		Form.CmdEnterBootLoader.PerformClick()
		Form.CmdWrChecksum.PerformClick()
		Assert.Equal("Write Checksum Successful", Status)
	End Sub

	<Fact>
	Public Sub ExitAndResetFailsVerifyWithoutTheBlocks()
		Connect()
		Form.CmdEnterBootLoader.PerformClick()
		Form.CmdWrChecksum.PerformClick()
		Form.CmdExit.PerformClick()
		Assert.Equal("Image Verify Error", Status)
	End Sub

	''' <summary>
	''' Runs, in place of the bridge stand-in, a bridge that takes every write and answers every read with Reply
	''' (FF: the read failed), loads a boot file of blocks 0 to 2 and opens COM1.
	''' </summary>
	Private Sub ConnectFake(ParamArray Reply() As Byte)
		Dim Device = Pty()
		Dim Bridge As New Thread(
			Sub()
				Try
					Using Port As New FileStream(Device, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1),
						Answers As New FileStream(Device, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
						While Port.ReadByte() = &HFF
							Port.ReadByte()
							Dim Length = Port.ReadByte()
							Dim Command = CByte(Port.ReadByte())
							For i = 1 To Length
								Port.ReadByte()
							Next
							Dim Data = If(Command = &H83, {CByte(0)}, Reply)
							Dim Frame = {CByte(&HFF), CByte(1), CByte(Data.Length + 1), Command}.Concat(Data).ToList()
							Frame.Add(CByte(Frame.Skip(1).Sum(Function(b) CInt(b)) And &HFF))
							Answers.Write(Frame.ToArray(), 0, Frame.Count)
							Answers.Flush()
						End While
					End Using
				Catch Closed As IOException
				End Try
			End Sub) With {.IsBackground = True}
		Bridge.Start()
		Form.OpenBootFile(BootFile(0, 1, 2))
		Form.CmdSerialPort.PerformClick()
	End Sub

	''' <summary>
	''' With a bridge that takes every write but fails every read (status FF), Auto stops at the enter
	''' record's status and Write Block doesn't go on to exit.
	''' </summary>
	<Fact>
	Public Sub AutoStopsWhenTheStatusCannotBeRead()
		ConnectFake(&HFF)
		Form.CmdAuto.PerformClick()
		Assert.Equal("Read Error", Status)
		Assert.DoesNotContain("Attempting to Write Block", Form.TextBox1.Text)
		Form.TxtBlock.Text = "2"
		Form.CmdWriteBlock.PerformClick()
		Assert.Contains("Attempting to Write Block", Form.TextBox1.Text)
		Assert.DoesNotContain("Exit Bootloader", Form.TextBox1.Text)
	End Sub

	''' <summary>A target whose status after the enter record holds neither the bootload bit nor an error bit.</summary>
	<Fact>
	Public Sub AutoStopsWhenTheTargetDoesNotEnterBootloadMode()
		ConnectFake(&H38, 1, 0)
		Form.CmdAuto.PerformClick()
		Assert.Equal("Error Enter Bootloader", Status)
		Assert.DoesNotContain("Attempting to Write Block", Form.TextBox1.Text)
	End Sub

	<Fact>
	Public Sub HexToBytesTakesTwoCharactersAByte()
		Assert.Equal(New Byte() {&HFF, &H3B, &HA}, Utilities.HexToBytes("FF3b0A"))
		Assert.Empty(Utilities.HexToBytes(""))
	End Sub
End Class
