Option Strict Off
Option Explicit On
Public Class VISAExample
	Inherits System.Windows.Forms.Form
	'========================================================================
	'  Microsoft Visual Basic .Net (VB.NET) Statistics measurement example
	'

	'  Description:
	'
	'      This Microsoft VB.NET program measures a 1kHz, 1Vpp sine wave
	'      connected to the Channel 1 of the 53181A using the statistics function
	'      and displays the data on the controller.
	'
	'========================================================================

	Private videfaultRM As Integer = 0
	Private vi As Integer = 0
	Private errorStatus As Integer
	Private connected As Boolean = False
	Private ReturnedData As String
	'================================================================
	' Sub: VISAExample_Load
	'================================================================
    Private Sub VISAExample_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		List1.Items.Add("Connect a 1kHz signal to channel 1;")
		List1.Items.Add("Click on 'Get Statistics' button to get data.")
	End Sub
	'================================================================
	' Sub: RunProgram
	'================================================================
	Private Sub RunProgram()

		Dim Ptime As Integer, Etime, CurTime As Long 'Elapsed & Present times

		If connected = False Then OpenPort()

		' Verify instrument model is appropriate
		SendCmd("*IDN?")
		ReturnedData = GetData()
		' InStr gives a position or 0, so the Or is non-zero when any accepted model appears in
		' the ID.
		If (InStr(ReturnedData, "53131A") Or InStr(ReturnedData, "53132A") Or InStr(ReturnedData, "53181A")) Then
			List1.Items.Clear()
			List1.Items.Add("Instrument ID is:")
			List1.Items.Add(ReturnedData)
		Else
			MsgBox("Incorrect GPIB address selected; use the correct address!")
			' Both sessions are closed and connected is cleared, so the next click reopens at the
			' current address.
			errorStatus = visa32.viClose(vi) ' Close device session
			errorStatus = visa32.viClose(videfaultRM) ' Close VISA resource manager session
			connected = False
			Exit Sub
		End If

		' Reset comes before any configuration so that later settings are not overwritten. The
		' status enables are then cleared so no service requests fire.
		SendCmd("*RST")
		SendCmd("*CLS")
		SendCmd("*SRE 0")
		SendCmd("*ESE 0")
		SendCmd("STATus:PRESet")

		List1.Items.Add("")
		List1.Items.Add("Getting Statistical Data; please wait!")
        ' The UI thread blocks in the polling loop below, so the message is painted now.
        List1.Refresh()

		SendCmd("SENSe:FUNCtion:ON ':XNONe:FReQUency 1'")        ' Choose measurement
		SendCmd("DISPlay:WINDow:TEXT:FEED ':CALCulate3'")        ' Choose data display
		SendCmd("CALCulate3:AVERage:TYPE SDEViation")            ' Choose statistics type
		SendCmd("CALCulate3:AVERage:STATe ON")                   ' Turn statistics "ON"
		SendCmd("CALCulate3:AVERage:COUNT 50")                   ' Sets number of sample points to 50
		SendCmd("TRIGger:COUNt:AUTO ON")                         ' Set trigger for single shot
		SendCmd("INITiate")                                      ' Start measurement
		SendCmd("*OPC")                                          ' Event status

		' Ptime is in milliseconds to match TickCount, e.g. starting at 1000 gives Etime 81000.
		Ptime = 80000                                            ' Wait up to 80 seconds
		CurTime = Environment.TickCount()
		Etime = CurTime + Ptime

		ReturnedData = "0"
		' Each *ESR? read returns and clears the event status register. The loop ends on the first
		' non-zero value, which the *OPC sent above raises once the 50-sample run is done.
		Do While Val(ReturnedData) = 0
			SendCmd("*ESR?")                                     ' Wait for measurement to complete
			ReturnedData = GetData()
			CurTime = Environment.TickCount()
			If CurTime > Etime Then
				MsgBox("Measurement Timed Out")
				visa32.viClear(vi)
				SendCmd("*CLS")
				' End_Prog terminates the process, so the polling loop never resumes after a
				' timeout.
				End_Prog()
			End If
		Loop

		List1.Items.Clear()                ' Clears ListBox

		SendCmd("CALCulate3:AVERage:COUNt?") ' Get sample points
		ReturnedData = GetData()
		List1.Items.Add("Total count: " & ReturnedData)

		' The type is switched before each CALCulate3:DATA? so that each query returns a different
		' statistic of the same finished run.
		SendCmd("CALCulate3:AVERage:TYPE MINimum")   ' Get minimum value
		SendCmd("CALCulate3:DATA?")
		ReturnedData = GetData()
		List1.Items.Add("")
		List1.Items.Add("MINimum value: " & ReturnedData)

		SendCmd("CALCulate3:AVERage:TYPE MAXimum")   ' Get maximum value
		SendCmd("CALCulate3:DATA?")
		ReturnedData = GetData()
		List1.Items.Add("")
		List1.Items.Add("MAXimum value: " & ReturnedData)


		SendCmd("CALCulate3:AVERage:TYPE MEAN")      ' Get mean value
		SendCmd("CALCulate3:DATA?")
		ReturnedData = GetData()
		List1.Items.Add("")
		List1.Items.Add("MEAN value: " & ReturnedData)


		SendCmd("CALCulate3:AVERage:TYPE SDEViation")   ' Get standard deviation
		SendCmd("CALCulate3:DATA?")
		ReturnedData = GetData()
		List1.Items.Add("")
		List1.Items.Add("SDEViation value: " & ReturnedData)

		Check_Error("Statistics")

		List1.Items.Add("")
		List1.Items.Add("DONE!")

		EndProg.Focus()
	End Sub

	'================================================================
	' Sub: OpenPort - open GPIB VISA port
	'================================================================
	Private Sub OpenPort()
		Dim addressline As String
		addressline = UCase(ioType.Text)

		errorStatus = visa32.viOpenDefaultRM(videfaultRM) ' open VISA resource manager session
		errorStatus = visa32.viOpen(videfaultRM, addressline & "::INSTR", 0, 0, vi) ' open device session
		' Each read waits at most 2 seconds for a reply.
		errorStatus = visa32.viSetAttribute(vi, visa32.VI_ATTR_TMO_VALUE, 2000) '  set 2 second timeout
		If errorStatus < 0 Then
			MsgBox("Unable to Open port; check address")
			End
		End If
		connected = True
	End Sub


	'================================================================
	' Sub: SendCmd - send instrument command over GPIB
	'================================================================
	Private Sub SendCmd(ByVal SCPICmd As String)
		errorStatus = visa32.viPrintf(vi, SCPICmd & vbLf)  ' Send command string to instrument
		If errorStatus < 0 Then
			MsgBox("I/O Error")
			errorStatus = visa32.viClose(vi)
			End
		End If
	End Sub

	'================================================================
	' Sub: GetData - get response from instrument over GPIB 
	'================================================================
	Private Function GetData() As String

		Dim readBuffer As New System.Text.StringBuilder(2048)

		' The read is limited to 2048 chars to match the buffer capacity.
		errorStatus = visa32.viScanf(vi, "%2048t", readBuffer)    ' Read data back
		If errorStatus < 0 Then
			MsgBox("I/O Error")
			errorStatus = visa32.viClose(vi)
			End
		End If

		GetData = readBuffer.ToString
		If InStr(GetData, vbLf) Then
			' Cuts from the first line feed to the end, e.g. "+1.0E+03" plus LF is 9 chars, InStr
			' gives 9, so Remove(8, 1) leaves the number.
			GetData = GetData.Remove(InStr(GetData, vbLf) - 1, Len(GetData) - InStr(GetData, vbLf) + 1)	' Remove EOF character
		End If

	End Function

	'================================================================
	' Sub: Check_Error - checks and prints any instrument errors
	'================================================================
	Private Sub Check_Error(ByVal msg As String)
		Dim inst_err As Integer
		Dim err_text As String
		Dim err_msg As String

		SendCmd("SYSTem:ERRor?")
		err_text = GetData()
		' Val reads only the leading number of a reply such as +0,"No error", so 0 means the queue
		' is empty.
		inst_err = CInt(Val(err_text))
		Dim loop_flag As Integer = 0
		' Drains the instrument error queue one entry per query. Any entry found makes the program
		' end below after closing both sessions.
		Do While inst_err <> 0
			loop_flag = 1

			err_msg = "Error in: " & msg & vbLf
			err_msg = err_msg & "Error Number: " & Str(inst_err) & vbLf & "Error Message: " & err_text

			MsgBox(err_msg)
			SendCmd("SYSTem:ERRor?")
			err_text = GetData()
			inst_err = CInt(Val(err_text))
		Loop

		If loop_flag Then
			SendCmd("*CLS")
			errorStatus = visa32.viClose(vi)
			errorStatus = visa32.viClose(videfaultRM)
			End
		End If

	End Sub
	'================================================================
	' Sub: End_prog
	'================================================================
	Private Sub End_Prog()

		If connected = True Then
			SendCmd("*CLS")
			errorStatus = visa32.viClose(vi) ' Close device session
			errorStatus = visa32.viClose(videfaultRM) ' Close VISA resource manager session
		End If
		End
	End Sub

	Private Sub GetReadings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GetReadings.Click
		List1.Items.Clear()

		RunProgram()
	End Sub

	Private Sub EndProg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EndProg.Click
		End_Prog()
	End Sub

	Private Sub Address_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Address.Click
		' Existing sessions are closed before reopening, so one pair stays open at a time.
		If connected = True Then
			errorStatus = visa32.viClose(vi)
			errorStatus = visa32.viClose(videfaultRM)
		End If
		OpenPort()
	End Sub

	Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click

	End Sub

	Private Sub ioType_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ioType.TextChanged

	End Sub
End Class
