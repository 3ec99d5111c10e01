Option Strict Off
Option Explicit On
'========================================================================
'  Stand-in for the VISA library's visa32 module and the GPIB frequency
'  counter behind it, neither of which can be had here. It holds only
'  the members the form calls and simulates one counter at GPIB0::3.
'
'  Settings (environment variables):
'      VISA_STUB_IDN     answers *IDN? instead of the 53181A identity
'      VISA_STUB_SIGNAL  text file of channel 1 frequencies in Hz, one a
'                        line; read when INITiate comes
'========================================================================
Module visa32
	Public Const VI_ATTR_TMO_VALUE As Integer = &H3FFF001A
	Private Const VI_SUCCESS As Integer = 0
	Private Const VI_ERROR_INV_OBJECT As Integer = &HBFFF000E
	Private Const VI_ERROR_RSRC_NFOUND As Integer = &HBFFF0011
	Private Const VI_ERROR_TMO As Integer = &HBFFF0015
	Private Const COUNTER As String = "GPIB0::3::INSTR"

	' Open sessions and the resource each one holds ("" for a resource manager)
	Private sessions As New Dictionary(Of Integer, String)
	Private lastSession As Integer = 0

	' The counter: output queue, error queue, event status register, statistics settings and
	' the readings of the last measurement (Nothing while it is not complete)
	Private replies As New Queue(Of String)
	Private errors As New Queue(Of String)
	Private esr As Integer = 0
	Private statType As String = "SDEVIATION"
	Private statCount As Integer = 100
	Private initiated As Boolean = False
	Private readings As Double() = Nothing

	Public Function viOpenDefaultRM(ByRef sesn As Integer) As Integer
		lastSession += 1
		sesn = lastSession
		sessions(sesn) = ""
		Return VI_SUCCESS
	End Function

	Public Function viOpen(ByVal sesn As Integer, ByVal rsrcName As String, ByVal accessMode As Integer, ByVal timeout As Integer, ByRef vi As Integer) As Integer
		vi = 0
		If Not sessions.ContainsKey(sesn) OrElse sessions(sesn) <> "" Then Return VI_ERROR_INV_OBJECT
		If UCase(rsrcName) <> COUNTER Then Return VI_ERROR_RSRC_NFOUND
		lastSession += 1
		vi = lastSession
		sessions(vi) = COUNTER
		Return VI_SUCCESS
	End Function

	Public Function viSetAttribute(ByVal vi As Integer, ByVal attrName As Integer, ByVal attrValue As Integer) As Integer
		If Not sessions.ContainsKey(vi) Then Return VI_ERROR_INV_OBJECT
		Return VI_SUCCESS
	End Function

	Public Function viPrintf(ByVal vi As Integer, ByVal writeFmt As String) As Integer
		If Not IsCounter(vi) Then Return VI_ERROR_INV_OBJECT
		For Each command As String In Split(writeFmt, vbLf)
			If Trim(command) <> "" Then Execute(Trim(command))
		Next
		Return VI_SUCCESS
	End Function

	Public Function viScanf(ByVal vi As Integer, ByVal readFmt As String, ByVal arg As System.Text.StringBuilder) As Integer
		If Not IsCounter(vi) Then Return VI_ERROR_INV_OBJECT
		If replies.Count = 0 Then Return VI_ERROR_TMO
		arg.Length = 0
		arg.Append(replies.Dequeue() & vbLf)
		Return VI_SUCCESS
	End Function

	Public Function viClear(ByVal vi As Integer) As Integer
		If Not IsCounter(vi) Then Return VI_ERROR_INV_OBJECT
		replies.Clear()
		Return VI_SUCCESS
	End Function

	Public Function viClose(ByVal vi As Integer) As Integer
		If Not sessions.Remove(vi) Then Return VI_ERROR_INV_OBJECT
		Return VI_SUCCESS
	End Function

	Private Function IsCounter(ByVal vi As Integer) As Boolean
		Return sessions.ContainsKey(vi) AndAlso sessions(vi) = COUNTER
	End Function

	'================================================================
	' Sub: Execute - carry out one command the counter received
	'================================================================
	Private Sub Execute(ByVal command As String)
		Dim header As String = UCase(Split(command, " ")(0))
		Dim param As String = Trim(Mid(command, Len(header) + 1))

		Select Case header
			Case "*IDN?"
				replies.Enqueue(If(Environment.GetEnvironmentVariable("VISA_STUB_IDN"), "SIMULATED,53181A,0,0"))
			Case "*RST"
				initiated = False
				readings = Nothing
			Case "*CLS"
				esr = 0
				errors.Clear()
			Case "*SRE", "*ESE", "STATUS:PRESET", "SENSE:FUNCTION:ON", "DISPLAY:WINDOW:TEXT:FEED", "CALCULATE3:AVERAGE:STATE", "TRIGGER:COUNT:AUTO"
			Case "CALCULATE3:AVERAGE:TYPE"
				statType = UCase(param)
			Case "CALCULATE3:AVERAGE:COUNT"
				statCount = CInt(Val(param))
			Case "CALCULATE3:AVERAGE:COUNT?"
				replies.Enqueue("+" & statCount)
			Case "INITIATE"
				' Takes the first COUNT readings; with fewer, or no signal, it never completes
				initiated = True
				readings = Nothing
				Dim signal As String = Environment.GetEnvironmentVariable("VISA_STUB_SIGNAL")
				If signal = "" OrElse Not IO.File.Exists(signal) Then Exit Select
				Dim taken As New List(Of Double)
				For Each line As String In IO.File.ReadAllLines(signal)
					If Trim(line) <> "" And taken.Count < statCount Then taken.Add(Val(line))
				Next
				If taken.Count = statCount Then readings = taken.ToArray()
			Case "*OPC"
				If Not initiated Or readings IsNot Nothing Then esr = esr Or 1
			Case "*ESR?"
				replies.Enqueue("+" & esr)
				esr = 0
			Case "CALCULATE3:DATA?"
				If readings IsNot Nothing Then replies.Enqueue(Statistic().ToString("+0.00000000000000E+000;-0.00000000000000E+000", Globalization.CultureInfo.InvariantCulture))
			Case "SYSTEM:ERROR?"
				replies.Enqueue(If(errors.Count > 0, errors.Dequeue(), "+0,""No error"""))
			Case Else
				errors.Enqueue("-113,""Undefined header""")
		End Select
	End Sub

	'================================================================
	' Function: Statistic - the current TYPE's value over the readings
	'================================================================
	Private Function Statistic() As Double
		Dim mean As Double = readings.Average()
		Select Case statType
			Case "MINIMUM" : Return readings.Min()
			Case "MAXIMUM" : Return readings.Max()
			Case "MEAN" : Return mean
			Case Else : Return Math.Sqrt(readings.Sum(Function(r) (r - mean) ^ 2) / (readings.Length - 1))
		End Select
	End Function
End Module
