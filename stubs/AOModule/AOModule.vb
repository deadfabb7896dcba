' Plain stand-in for the analog-output module on the bus, a device that cannot be had here: a console
' program that answers the commands of shared/protocol.md on TCP instead of a COM line.
' Arguments: host:port to listen on (127.0.0.1), its address (two hex digits, default 00), its model
' (default 7024). It serves one connection at a time, keeps its values across connections and prints
' each command with its reply. It simulates nothing else: no watchdog timer runs out.
Public Module Program
	Public Sub Main(ByVal args As String())
		Dim target As String() = args(0).Split(":"c)
		Dim station As New AOModule(If(args.Length > 1, args(1).ToUpper(), "00"), If(args.Length > 2, args(2), "7024"))
		Dim listener As New TcpListener(IPAddress.Parse(target(0)), CInt(target(1)))
		listener.Start()
		Console.WriteLine("AO module listening on " + args(0))
		Do
			Using line As Socket = listener.AcceptSocket()
				Dim command As New StringBuilder
				Dim oneByte(0) As Byte
				Do While line.Receive(oneByte) > 0
					If oneByte(0) <> 13 Then
						command.Append(ChrW(oneByte(0)))
						Continue Do
					End If
					Dim reply As String = station.Answer(command.ToString())
					Console.WriteLine(command.ToString() + " -> " + If(reply, "(no reply)"))
					If reply IsNot Nothing Then line.Send(Encoding.ASCII.GetBytes(reply + vbCr))
					command.Clear()
				Loop
			End Using
		Loop
	End Sub
End Module

Public Class AOModule
	' The commands that write and read the output, power-on and safe value of a channel.
	Private Shared ReadOnly Writes As String() = {"#", "$4", "~5"}
	Private Shared ReadOnly Reads As String() = {"$6", "$7", "~4"}
	Private ReadOnly Address, Model As String
	Private ReadOnly Values(2, 3) As Single
	Private WdtEnabled As String = "0"
	Private WdtTimeout As String = "00"

	Public Sub New(ByVal address As String, ByVal model As String)
		Me.Address = address
		Me.Model = model
	End Sub

	' The reply to a command without its CR, or Nothing where the module stays silent.
	Public Function Answer(ByVal command As String) As String
		If command.Length < 3 OrElse command.Substring(1, 2) <> Address Then Return Nothing
		Dim body As String = command.Substring(0, 1) + command.Substring(3)
		Dim value As Match = Regex.Match(body, "^(#|\$[467]|~[45])([0-3])([+-]\d\d\.\d{3})?$")
		If value.Success Then
			Dim channel As Integer = CInt(value.Groups(2).Value)
			Dim kind As Integer = Array.IndexOf(Writes, value.Groups(1).Value)
			If kind >= 0 AndAlso value.Groups(3).Success Then
				Values(kind, channel) = Single.Parse(value.Groups(3).Value, CultureInfo.InvariantCulture)
				Return If(kind = 0, ">", "!" + Address)
			End If
			kind = Array.IndexOf(Reads, value.Groups(1).Value)
			If kind >= 0 AndAlso Not value.Groups(3).Success Then
				Return "!" + Address + Values(kind, channel).ToString("+00.000;-00.000", CultureInfo.InvariantCulture)
			End If
		End If
		Dim watchdog As Match = Regex.Match(body, "^~3([01])([0-9A-F]{2})$")
		If watchdog.Success Then
			WdtEnabled = watchdog.Groups(1).Value
			WdtTimeout = watchdog.Groups(2).Value
			Return "!" + Address
		End If
		Select Case body
			Case "~2" : Return "!" + Address + WdtEnabled + WdtTimeout
			Case "~1" : Return "!" + Address
			Case "$M" : Return "!" + Address + Model
		End Select
		Return "?" + Address
	End Function
End Class
