' Replacement of the vendor's serial I/O library PACNET, which cannot be had here: only the members
' that Form1 calls, written from those calls and shared/protocol.md. The line to the module is TCP
' to the host:port held by the environment variable named like the port ("COM3"), not a COM port.

' What a failed call leaves for ErrHandling.GetLastError.
Public Enum ErrCode As UInteger
	NoError = 0
	PortNotOpen = &H1001
	ReplyTimeout = &H1002
	ModuleRefused = &H1003
	InvalidReply = &H1004
End Enum

Public Module ErrHandling
	Friend LastError As ErrCode = ErrCode.NoError

	Public Function GetLastError() As UInt32
		Return LastError
	End Function

	' Records the error and gives Nothing, for the caller to return.
	Friend Function Fail(ByVal code As ErrCode) As Object
		LastError = code
		Return Nothing
	End Function
End Module

Public Module MISC
	Public Function AnsiString(ByVal text As String) As Byte()
		Return Encoding.ASCII.GetBytes(text)
	End Function

	' The text of the buffer up to its first zero byte.
	Public Function WideString(ByVal buffer As Byte()) As String
		Dim length As Integer = Array.IndexOf(buffer, CByte(0))
		Return Encoding.ASCII.GetString(buffer, 0, If(length < 0, buffer.Length, length))
	End Function
End Module

Public Module UART
	Private Const ReplyTimeoutMs As Integer = 500
	Private ReadOnly Lines As New Dictionary(Of IntPtr, Socket)
	Private LastHandle As Integer = 0

	' openString is "port,baud"; the baud rate is not used on this line.
	Public Function Open(ByVal openString As String) As IntPtr
		Dim target As String = Environment.GetEnvironmentVariable(openString.Split(","c)(0))
		Dim line As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
		If target <> "" Then
			Try
				line.Connect(target.Split(":"c)(0), CInt(target.Split(":"c)(1)))
			Catch ex As SocketException
			End Try
		End If
		If Not line.Connected Then
			line.Close()
			Fail(ErrCode.PortNotOpen)
			Return IntPtr.Zero
		End If
		LastHandle += 1
		Lines(New IntPtr(LastHandle)) = line
		Return New IntPtr(LastHandle)
	End Function

	Public Sub Close(ByVal hPort As IntPtr)
		Dim line As Socket = Nothing
		If Lines.TryGetValue(hPort, line) Then
			line.Close()
			Lines.Remove(hPort)
		End If
	End Sub

	' Sends count bytes of command (all of it when shorter) and CR; copies the reply without CR into
	' reply, ending it with a zero byte. True when a reply came.
	Public Function SendCmdExt(ByVal hPort As IntPtr, ByVal command As Byte(), ByVal count As UInt32, ByVal reply As Byte(), ByVal size As UInt32) As Boolean
		Dim answer As String = Exchange(hPort, Encoding.ASCII.GetString(command, 0, Math.Min(CInt(count), command.Length)))
		If answer Is Nothing Then Return False
		Dim length As Integer = Math.Min(answer.Length, CInt(size) - 1)
		Encoding.ASCII.GetBytes(answer, 0, length, reply, 0)
		reply(length) = 0
		Return True
	End Function

	' Sends the command with CR and gives the reply without CR ("" when none is awaited), or Nothing
	' with the error recorded.
	Friend Function Exchange(ByVal hPort As IntPtr, ByVal command As String, Optional ByVal awaitReply As Boolean = True) As String
		Dim line As Socket = Nothing
		If Not Lines.TryGetValue(hPort, line) Then Return Fail(ErrCode.PortNotOpen)
		line.Send(Encoding.ASCII.GetBytes(command + vbCr))
		Dim reply As New StringBuilder
		Dim oneByte(0) As Byte
		Dim waited As Stopwatch = Stopwatch.StartNew()
		Do While awaitReply
			Dim left As Long = ReplyTimeoutMs - waited.ElapsedMilliseconds
			If left <= 0 OrElse Not line.Poll(CInt(left) * 1000, SelectMode.SelectRead) OrElse line.Receive(oneByte) = 0 Then
				Return Fail(ErrCode.ReplyTimeout)
			End If
			If oneByte(0) = 13 Then Exit Do
			reply.Append(ChrW(oneByte(0)))
		Loop
		Return reply.ToString()
	End Function
End Module

Public Module PAC_IO
	' The form of a value on the line: sign, two digits, point, three digits.
	Private Const DataFormat As String = "+00.000;-00.000"
	Private Const DataPattern As String = "([+-]\d\d\.\d{3})"
	Private Const RemoteIO As Integer = &H100

	' The slot value that the calls below take for the module at this address on the line.
	Public Function PAC_REMOTE_IO(ByVal address As Integer) As Integer
		Return RemoteIO Or address
	End Function

	Public Function WriteAO(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal channel As Integer, ByVal totalChannels As Integer, ByVal value As Single) As Boolean
		Return Ask(hPort, slot, "#", Hex(channel) + Data(value), ">") IsNot Nothing
	End Function

	Public Function ReadAO(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal channel As Integer, ByVal totalChannels As Integer, ByRef value As Single) As Boolean
		Return ReadValue(hPort, slot, "$", "6" + Hex(channel), value)
	End Function

	Public Function WriteModulePowerOnValueAO(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal channel As Integer, ByVal totalChannels As Integer, ByVal value As Single) As Boolean
		Return Ask(hPort, slot, "$", "4" + Hex(channel) + Data(value), "!AA") IsNot Nothing
	End Function

	Public Function ReadModulePowerOnValueAO(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal channel As Integer, ByVal totalChannels As Integer, ByRef value As Single) As Boolean
		Return ReadValue(hPort, slot, "$", "7" + Hex(channel), value)
	End Function

	Public Function WriteModuleSafeValueAO(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal channel As Integer, ByVal totalChannels As Integer, ByVal value As Single) As Boolean
		Return Ask(hPort, slot, "~", "5" + Hex(channel) + Data(value), "!AA") IsNot Nothing
	End Function

	Public Function ReadModuleSafeValueAO(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal channel As Integer, ByVal totalChannels As Integer, ByRef value As Single) As Boolean
		Return ReadValue(hPort, slot, "~", "4" + Hex(channel), value)
	End Function

	' timeout is in 0.1 s; the safe value does not go on the line.
	Public Function SetModuleWDTConfig(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal enable As Short, ByVal timeout As Integer, ByVal safeValue As Integer) As Boolean
		Return Ask(hPort, slot, "~", "3" + enable.ToString() + timeout.ToString("X2"), "!AA") IsNot Nothing
	End Function

	Public Function GetModuleWDTConfig(ByVal hPort As IntPtr, ByVal slot As Integer, ByRef enable As Short, ByRef timeout As Integer, ByRef safeValue As Integer) As Boolean
		Dim reply As Match = Ask(hPort, slot, "~", "2", "!AA([01])([0-9A-F]{2})")
		If reply Is Nothing Then Return False
		enable = CShort(reply.Groups(1).Value)
		timeout = Convert.ToInt32(reply.Groups(2).Value, 16)
		Return True
	End Function

	Public Function ResetModuleWDT(ByVal hPort As IntPtr, ByVal slot As Integer) As Boolean
		Return Ask(hPort, slot, "~", "1", "!AA") IsNot Nothing
	End Function

	' Host OK to every module on the line; no module replies to it.
	Public Function RefreshModuleWDT(ByVal hPort As IntPtr, ByVal slot As Integer) As Boolean
		Return UART.Exchange(hPort, "~**", False) IsNot Nothing
	End Function

	Private Function Data(ByVal value As Single) As String
		Return value.ToString(DataFormat, CultureInfo.InvariantCulture)
	End Function

	Private Function ReadValue(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal prefix As String, ByVal rest As String, ByRef value As Single) As Boolean
		Dim reply As Match = Ask(hPort, slot, prefix, rest, "!AA" + DataPattern)
		If reply Is Nothing Then Return False
		value = Single.Parse(reply.Groups(1).Value, CultureInfo.InvariantCulture)
		Return True
	End Function

	' Sends prefix, the module's address and rest; gives the reply when it has the form given (AA
	' standing for the address), else Nothing with the error recorded.
	Private Function Ask(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal prefix As String, ByVal rest As String, ByVal form As String) As Match
		Dim address As String = (slot And &HFF).ToString("X2")
		Dim reply As String = UART.Exchange(hPort, prefix + address + rest)
		If reply Is Nothing Then Return Nothing
		Dim result As Match = Regex.Match(reply, "^" + form.Replace("AA", address) + "$")
		If result.Success Then Return result
		Return Fail(If(reply = "?" + address, ErrCode.ModuleRefused, ErrCode.InvalidReply))
	End Function
End Module
