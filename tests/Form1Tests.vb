' Drives Form1 as its Sub Main starts it, with the PACNET replacement, against the module stand-in of
' stubs/ listening on loopback: COM3 leads to a model 7024, COM4 to a model 7022.
Public Class Form1Tests
	Implements IDisposable

	' What the stand-ins print: each command they got and their reply.
	' The stand-ins write from their own threads through Output, which locks itself; reads take that lock.
	Private Shared ReadOnly Traffic As New IO.StringWriter()
	Private Shared ReadOnly Output As IO.TextWriter = IO.TextWriter.Synchronized(Traffic)
	Private ReadOnly Window As New Form1()

	Shared Sub New()
		Console.SetOut(Output)
		Environment.SetEnvironmentVariable("COM3", "127.0.0.1:47124")
		Environment.SetEnvironmentVariable("COM4", "127.0.0.1:47122")
		For Each args As String() In {({"127.0.0.1:47124"}), ({"127.0.0.1:47122", "00", "7022"})}
			Dim stand_in As New Threading.Thread(Sub() AOModule.Program.Main(args)) With {.IsBackground = True}
			stand_in.Start()
		Next
		Threading.SpinWait.SpinUntil(Function() Heard().Contains("47124") AndAlso Heard().Contains("47122"), 5000)
	End Sub

	Public Sub New()
		SyncLock Output
			Traffic.GetStringBuilder().Clear()
		End SyncLock
		Window.Show()
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		If Box("btnClose").Enabled Then Click("btnClose")
		Window.Dispose()
	End Sub

	Private Shared Function Heard() As String
		SyncLock Output
			Return Traffic.ToString()
		End SyncLock
	End Function

	Private Function Box(ByVal name As String) As Control
		Return Window.Controls.Find(name, True)(0)
	End Function

	' Clicks the button; gives what each message box it showed said, closing each.
	Private Function Click(ByVal button As String) As List(Of String)
		Dim said As New List(Of String)
		Dim closer As New Timer() With {.Interval = 50}
		AddHandler closer.Tick, Sub()
									For Each shown As Form In Application.OpenForms
										If shown IsNot Window Then
											said.Add(CStr(shown.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(shown)))
											shown.Close()
											Exit For
										End If
									Next
								End Sub
		closer.Start()
		Try
			CType(Box(button), Button).PerformClick()
		Finally
			closer.Dispose()
		End Try
		Return said
	End Function

	<Fact>
	Public Sub StartsOnCOM3At9600WithThePanelOff()
		Dim boxes As String() = {"cmbCOMPort", "cmbBaudRate", "txtAddress", "txtTotalCH", "txtCurrentCH", "txtValue", "txtbWTDTimeout"}
		Assert.Equal({"COM3", "9600", "00", "4", "0", "1.23", "50"}, boxes.Select(Function(name) Box(name).Text))
		Assert.False(Box("panel1").Enabled)
		Assert.False(Box("btnClose").Enabled)
	End Sub

	<Fact>
	Public Sub CloseDisablesThePanelAndOpenWorksAgain()
		Click("btnOpen")
		Assert.True(Box("panel1").Enabled)
		Click("btnWrite")
		Click("btnClose")
		Assert.False(Box("panel1").Enabled)
		Click("btnOpen")
		Assert.Empty(Click("btnRead"))
		Assert.Equal("Read AO: 1.23", Box("txtRead").Text)
	End Sub

	<Fact>
	Public Sub ReadAOGivesWhatWriteAOWroteOnEachChannel()
		Click("btnOpen")
		Assert.Empty(Click("btnWrite"))
		Box("txtCurrentCH").Text = "2"
		Box("txtValue").Text = "-4.567"
		Click("btnWrite")
		Click("btnRead")
		Assert.Equal("Read AO: -4.567", Box("txtRead").Text)
		Box("txtCurrentCH").Text = "0"
		Click("btnRead")
		Assert.Equal("Read AO: 1.23", Box("txtRead").Text)
	End Sub

	' Text that is not a number stops the job with a message before anything goes on the line.
	<Theory>
	<InlineData("txtValue", "", "btnWrite")>
	<InlineData("txtbWTDTimeout", "x", "btnCfgWDT")>
	Public Sub NonNumericTextShowsAMessageAndSendsNothing(ByVal textBox As String, ByVal text As String, ByVal button As String)
		Click("btnOpen")
		Box(textBox).Text = text
		Assert.Single(Click(button))
		Assert.Equal("", Heard())
	End Sub

	<Fact>
	Public Sub ClearWritesZeroAndPutsZeroInTheValueBox()
		Click("btnOpen")
		Click("btnWrite")
		Assert.Empty(Click("btnClear"))
		Assert.Equal("0", Box("txtValue").Text)
		Click("btnRead")
		Assert.Equal("Read AO: 0", Box("txtRead").Text)
	End Sub

	<Fact>
	Public Sub GetWDTConfigGivesBackTheTimeoutConfigured()
		Click("btnOpen")
		Assert.Empty(Click("btnCfgWDT"))
		Box("txtbWTDTimeout").Text = "7"
		Click("btnGetWDT")
		Assert.Equal("50", Box("txtbWTDTimeout").Text)
	End Sub

	<Theory>
	<InlineData("btnRestWDT", "~001 -> !00")>
	<InlineData("btnRefreshWDT", "~** -> (no reply)")>
	Public Sub WatchdogCommandReachesTheModuleWithoutError(ByVal button As String, ByVal line As String)
		Click("btnOpen")
		Assert.Empty(Click(button))
		' A command without reply reaches the stand-in after the click is over.
		Assert.True(Threading.SpinWait.SpinUntil(Function() Heard().Contains(line), 1000), Heard())
	End Sub

	' The default module, a 7024, brings no warning on Read PowerOn.
	<Theory>
	<InlineData("btnWritePower", "btnReadPower", "2.5", "Read PowerOn ValueAO: 2.5")>
	<InlineData("btnWriteSafe", "btnReadSafe", "-3.75", "Read Safe ValueAO: -3.75")>
	Public Sub ReadGivesBackTheValueWritten(ByVal write As String, ByVal read As String, ByVal value As String, ByVal shown As String)
		Click("btnOpen")
		Box("txtValue").Text = value
		Assert.Empty(Click(write))
		Assert.Empty(Click(read))
		Assert.Equal(shown, Box("txtRead").Text)
	End Sub

	<Fact>
	Public Sub ReadPowerOnWarnsOfA7022AndDoesNotRead()
		CType(Box("cmbCOMPort"), ComboBox).SelectedIndex = 4
		Click("btnOpen")
		Assert.EndsWith("Your module is I-7022", Click("btnReadPower").Single())
		Assert.Equal("$00M -> !007022", Heard().Trim())
		Assert.Equal("", Box("txtRead").Text)
	End Sub

	' "001" sends "$001", which the module at 00 refuses; the read then goes to address 01.
	<Fact>
	Public Sub ReadPowerOnAfterARefusedModelCheckShowsTheReadError()
		Click("btnOpen")
		Box("txtAddress").Text = "001"
		Assert.Equal({"ReplyTimeout" + vbLf + "Error Code: 0x1002"}, Click("btnReadPower"))
	End Sub

	' No module at address 01; the module has no channel 7.
	<Theory>
	<InlineData("01", "0", "ReplyTimeout", "1002")>
	<InlineData("00", "7", "ModuleRefused", "1003")>
	Public Sub FailedReadNamesTheErrorWithItsCodeInHexAndShowsZero(ByVal address As String, ByVal channel As String, ByVal name As String, ByVal code As String)
		Click("btnOpen")
		Box("txtAddress").Text = address
		Box("txtCurrentCH").Text = channel
		Assert.Equal({name + vbLf + "Error Code: 0x" + code}, Click("btnRead"))
		Assert.Equal("Read AO: 0", Box("txtRead").Text)
	End Sub
End Class
