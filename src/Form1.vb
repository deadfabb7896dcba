' Drives an analog-output module over a serial port through the PACNET library. Open turns the two
' combo boxes into a "port,baud" string, keeps the returned handle in hPort and enables panel1;
' the other buttons live there and all talk to the module through that handle. Most of those
' handlers first call GetTxtValue to refresh the address, channel and value fields from the text
' boxes. Then they make one PACNET call. On failure they read PACNET's last error and show its
' ErrCode name with the code in hex. Close disables panel1 again, so the bus buttons need a fresh
' Open.
Partial Public Class Form1
#Region "Declaration"
	''' <summary>
	''' Holds the result of PAC_REMOTE_IO applied to the hex address, not the typed number itself;
	''' it is the form that every PAC_IO call receives.
	''' </summary>
	Private iAddress As Integer
	Private iCurrentCh As Integer
	Private iTotalCh As Integer
	Private fValue As Single
	''' <summary>
	''' Zero means no open port. Open leaves it at zero on failure, and panel1 stays disabled.
	''' </summary>
	Private hPort As IntPtr = IntPtr.Zero
#End Region

#Region "Functions"
	Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        ' With "COM1" and "9600" selected this passes "COM1,9600".
        hPort = PACNET.UART.Open(cmbCOMPort.Text + "," + cmbBaudRate.Text)
		If (hPort = IntPtr.Zero) Then
			Dim dwErr As UInt32 = PACNET.ErrHandling.GetLastError()
            ' Casting to ErrCode gives the enum member's name when one matches, or else the number
            ' as text. ToString("X") then adds the hex form, so 255 shows as "0xFF".
            MessageBox.Show(CType(dwErr, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: " + "0x" + dwErr.ToString("X"))
			Exit Sub
		End If
        btnOpen.Enabled = False
        btnClose.Enabled = True
        panel1.Enabled = True
	End Sub

	Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' The button states go back to the Form1_Load layout, so the buttons that need hPort are
        ' unreachable until Open succeeds again.
        PACNET.UART.Close(hPort)
		btnOpen.Enabled = True
		btnClose.Enabled = False
		panel1.Enabled = False
	End Sub

	Private Sub btnWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWrite.Click
		If (GetTxtValue() = False) Then Exit Sub
		Dim bRet As Boolean = False
        ' Writes fValue to channel iCurrentCh of a module with iTotalCh channels, all taken from
        ' the text boxes by GetTxtValue just before.
        bRet = PACNET.PAC_IO.WriteAO(hPort, iAddress, iCurrentCh, iTotalCh, fValue)
		If (bRet = False) Then
			Dim dwErr As UInt32 = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwErr, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: " + "0x" + dwErr.ToString("X"))
		End If
	End Sub

	Private Sub btnRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRead.Click
		If (GetTxtValue() = False) Then Exit Sub
		Dim bRet As Boolean = False
		Dim fGetValue As Single = 0
        bRet = PACNET.PAC_IO.ReadAO(hPort, iAddress, iCurrentCh, iTotalCh, fGetValue)
		If (bRet = False) Then
			Dim dwErr As UInt32 = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwErr, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: " + "0x" + dwErr.ToString("X"))
		End If
        ' This runs whether or not ReadAO succeeded, so after a failure the box shows whatever
        ' fGetValue holds, starting from 0.
        txtRead.Text = "Read AO: " + fGetValue.ToString()
	End Sub

	Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
		If (GetTxtValue() = False) Then Exit Sub
		Dim bRet As Boolean = False
        ' GetTxtValue still parses the value box even though 0 is written here, so invalid text
        ' there stops the clear with its message.
        bRet = PACNET.PAC_IO.WriteAO(hPort, iAddress, iCurrentCh, iTotalCh, 0)
		If (bRet = False) Then
			Dim dwErr As UInt32 = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwErr, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: " + "0x" + dwErr.ToString("X"))
		End If
		' The value box is reset to "0" even when the write failed.
		txtValue.Text = "0"
	End Sub

	Private Sub btnCfgWDT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCfgWDT.Click
		If (GetTxtValue() = False) Then Exit Sub
		Dim bRet As Boolean
		Dim Timeout As Integer = 0
		Try
			' This is a decimal parse, unlike the hex address. Empty text raises FormatException,
			' which the SystemException catch handles.
			Timeout = Convert.ToInt32(txtbWTDTimeout.Text)
		Catch ex As SystemException
			MessageBox.Show("WTDTimeout input format = number   EX:50 ")
			Exit Sub
		End Try
        ' Only the timeout comes from the form; the other two settings are passed as fixed values.
        bRet = PACNET.PAC_IO.SetModuleWDTConfig(hPort, iAddress, 1, Timeout, 0)
		If (bRet = False) Then
			Dim dwErr As UInt32 = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwErr, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: " + "0x" + dwErr.ToString("X"))
		End If
	End Sub

	Private Sub btnGetWDT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetWDT.Click
		If (GetTxtValue() = False) Then Exit Sub
		Dim bRet As Boolean
		Dim iSafeValue As Integer = 0
		Dim lTimeout As Integer = 0
		Dim sWDTstatus As Short = 0
        bRet = PACNET.PAC_IO.GetModuleWDTConfig(hPort, iAddress, sWDTstatus, lTimeout, iSafeValue)
		If (bRet = False) Then
			Dim dwErr As UInt32 = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwErr, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: " + "0x" + dwErr.ToString("X"))
		End If
		' Only the timeout is shown. The status and safe value are read but not displayed. Putting
		' the timeout back in the box lets the WDT config button resend it.
		txtbWTDTimeout.Text = lTimeout.ToString()
	End Sub

	Private Sub btnRestWDT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRestWDT.Click
		If (GetTxtValue() = False) Then Exit Sub
		Dim bRet As Boolean
        bRet = PACNET.PAC_IO.ResetModuleWDT(hPort, iAddress)
		If (bRet = False) Then
			Dim dwErr As UInt32 = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwErr, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: " + "0x" + dwErr.ToString("X"))
		End If
	End Sub

	Private Sub btnRefreshWDT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefreshWDT.Click
		If (GetTxtValue() = False) Then Exit Sub
		Dim bRet As Boolean
        bRet = PACNET.PAC_IO.RefreshModuleWDT(hPort, iAddress)
		If (bRet = False) Then
			Dim dwErr As UInt32 = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwErr, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: " + "0x" + dwErr.ToString("X"))
		End If
	End Sub

	Private Sub btnReadPower_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadPower.Click
		Dim sResult As String
		' A 20-byte reply buffer; its Length is passed with it so the call knows the room
		' available.
		Dim sValue(19) As Byte
		Dim bRet As Boolean
        ' Builds the command from the raw address text, not from GetTxtValue: address "01" sends
        ' "$01M".
        bRet = PACNET.UART.SendCmdExt(hPort, PACNET.MISC.AnsiString("$" + txtAddress.Text + "M"), 4, sValue, sValue.Length)
		If (bRet = True) Then
            sResult = PACNET.MISC.WideString(sValue)
			' Drops the first three characters of the reply ("!AA", or "?AA" when the module refuses).
			Dim sModule As String = sResult.Substring(3, sResult.Length - 3)
			' Example: the reply "!017022" leaves sModule "7022", so the power-on read is refused
			' with the model shown.
			If (sModule.StartsWith("7021") OrElse sModule.StartsWith("7022")) Then
                MessageBox.Show("The following modules do not support Read_AO_Power_On function" + ControlChars.Lf + ControlChars.Cr + "I-7021" + ControlChars.Lf + ControlChars.Cr + "I-7022" + ControlChars.Lf + ControlChars.Cr + ControlChars.Lf + ControlChars.Cr + ControlChars.Lf + ControlChars.Cr + "Your module is I-" + sModule)
				Exit Sub
			End If
		Else
			' Every failed send gets this address-format message, whatever the cause.
			MessageBox.Show("Address input format = ##   EX:01 ")
			Exit Sub
		End If

		' The power-on read below runs only after the model check passed.
		If (GetTxtValue() = False) Then Exit Sub
		Dim fGetValue As Single = 0
        bRet = PACNET.PAC_IO.ReadModulePowerOnValueAO(hPort, iAddress, iCurrentCh, iTotalCh, fGetValue)
		If (bRet = False) Then
			Dim dwErr As UInt32 = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwErr, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: " + "0x" + dwErr.ToString("X"))
		End If
		txtRead.Text = "Read PowerOn ValueAO: " + fGetValue.ToString()
	End Sub

	Private Sub btnWritePower_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWritePower.Click
		If (GetTxtValue() = False) Then Exit Sub
		Dim bRet As Boolean = False
        ' Same arguments as the plain write, but the value goes to the module's power-on setting
        ' instead of the live output.
        bRet = PACNET.PAC_IO.WriteModulePowerOnValueAO(hPort, iAddress, iCurrentCh, iTotalCh, fValue)
		If (bRet = False) Then
			Dim dwErr As UInt32 = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwErr, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: " + "0x" + dwErr.ToString("X"))
		End If
	End Sub

	Private Sub btnReadSafe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadSafe.Click
		If (GetTxtValue() = False) Then Exit Sub
		Dim bRet As Boolean = False
		Dim fGetValue As Single = 0
        bRet = PACNET.PAC_IO.ReadModuleSafeValueAO(hPort, iAddress, iCurrentCh, iTotalCh, fGetValue)
		If (bRet = False) Then
			Dim dwErr As UInt32 = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwErr, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: " + "0x" + dwErr.ToString("X"))
		End If
        txtRead.Text = "Read Safe ValueAO: " + fGetValue.ToString()
	End Sub

	Private Sub btnWriteSafe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteSafe.Click
		If (GetTxtValue() = False) Then Exit Sub
		Dim bRet As Boolean = False
        ' Stores fValue as the module's safe value for that channel; the read-safe button reads it
        ' back into txtRead.
        bRet = PACNET.PAC_IO.WriteModuleSafeValueAO(hPort, iAddress, iCurrentCh, iTotalCh, fValue)
		If (bRet = False) Then
			Dim dwErr As UInt32 = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwErr, PACNET.ErrCode).ToString() + ControlChars.Lf + "Error Code: " + "0x" + dwErr.ToString("X"))
		End If
	End Sub

	Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Selects the fourth port entry and the second baud entry, so Open has a full "port,baud"
		' pair to send.
		cmbCOMPort.SelectedIndex = 3
		cmbBaudRate.SelectedIndex = 1
		' Bus buttons stay disabled until Open returns a non-zero handle.
		panel1.Enabled = False
		btnClose.Enabled = False
	End Sub

	Private Function GetTxtValue() As Boolean
        ' Every handler calls this first, so the fields always match the text boxes at click time.
        ' Empty or non-numeric text makes Convert throw; the message shows and the handler stops
        ' before any bus traffic. The address is parsed as hex, as the model check sends it, so
        ' "10" gives 16.
        Try
            ' The fields are assigned one by one. If a later box fails to parse, the earlier
            ' fields already hold their new values when False is returned.
            iAddress = PACNET.PAC_IO.PAC_REMOTE_IO(Convert.ToInt32(txtAddress.Text, 16))
			iCurrentCh = Convert.ToInt32(txtCurrentCH.Text)
			iTotalCh = Convert.ToInt32(txtTotalCH.Text)
			' Convert.ToSingle follows the current culture, so the decimal separator must match
			' the system settings.
			fValue = Convert.ToSingle(txtValue.Text)
		Catch ex As SystemException
			MessageBox.Show("Input format: Address = ##   Channels = number   AO Value = float")
			Return False
		End Try
		Return True
	End Function
#End Region

    Public Shared Sub Main()
        ' Runs the project's default Form1 instance as the main window; the message loop ends when
        ' it closes.
        System.Windows.Forms.Application.Run(My.Forms.Form1)
    End Sub

End Class
