Option Strict Off
Option Explicit On
'================================================================
' Drives the form as the program joins it, against the stand-in
' counter in stubs/visa32.vb.
'================================================================
Public Class VISAExampleTests
	Private Function OpenForm() As VISAExample
		Dim form As New VISAExample()
		form.Show()
		Return form
	End Function

	Private Function Items(ByVal form As VISAExample) As String()
		' Reads the ListBox named List1 in display order, casting each entry to String.
		Return CType(form.Controls("List1"), ListBox).Items.Cast(Of String)().ToArray()
	End Function

	' The value after the label, e.g. 999 from "MINimum value: +9.99000000000000E+002"
	Private Function Listed(ByVal form As VISAExample, ByVal label As String) As Double
		' Single throws unless exactly one entry starts with the label; Val then takes the leading
		' number, so "+1.00000000000000E+003" gives 1000.
		Dim item As String = Items(form).Single(Function(i) i.StartsWith(label))
		Return Val(Mid(item, Len(label) + 1))
	End Function

	Private Sub ConnectSignal()
		' 25 readings of 999 Hz and 25 of 1001 Hz, then more that a 50-reading run leaves out
		Dim lines As New System.Collections.Generic.List(Of String)
		' Odd i writes 1001 and even i writes 999, which makes 25 of each.
		For i As Integer = 1 To 50
			lines.Add(If(i Mod 2 = 0, "999", "1001"))
		Next
		lines.Add("5000")
		Dim path As String = IO.Path.GetTempFileName()
		IO.File.WriteAllLines(path, lines)
		Environment.SetEnvironmentVariable("VISA_STUB_SIGNAL", path)
	End Sub

	<Fact>
	Public Sub WindowOpensWithInstructions()
		Using form As VISAExample = OpenForm()
			Assert.Equal({"Connect a 1kHz signal to channel 1;", "Click on 'Get Statistics' button to get data."}, Items(form))
		End Using
	End Sub

	<Fact>
	Public Sub GetStatisticsListsTheStatisticsOfTheSignal()
		ConnectSignal()
		Using form As VISAExample = OpenForm()
			CType(form.Controls("GetReadings"), Button).PerformClick()
			Assert.Contains("Total count: +50", Items(form))
			' The third argument is a precision of 6 decimal places. The standard deviation on 202
			' is a sample one: each reading lies 1 Hz from the mean of 1000, the squares sum to
			' 50, and 50 / 49 gives sqrt(50/49).
			Assert.Equal(999.0, Listed(form, "MINimum value: "), 6)
			Assert.Equal(1001.0, Listed(form, "MAXimum value: "), 6)
			Assert.Equal(1000.0, Listed(form, "MEAN value: "), 6)
			Assert.Equal(Math.Sqrt(50 / 49), Listed(form, "SDEViation value: "), 6)
			Assert.Equal("DONE!", Items(form).Last())
		End Using
	End Sub

	<Fact>
	Public Sub SelectAddressReopensTheSessionsBetweenRuns()
		ConnectSignal()
		Using form As VISAExample = OpenForm()
			form.Controls("ioType").Text = "gpib0::3"
			CType(form.Controls("Address"), Button).PerformClick()
			CType(form.Controls("GetReadings"), Button).PerformClick()
			' Pressing Address a second time, after a finished run, must still leave the next
			' GetReadings able to complete.
			CType(form.Controls("Address"), Button).PerformClick()
			CType(form.Controls("GetReadings"), Button).PerformClick()
			Assert.Contains("Total count: +50", Items(form))
			Assert.Equal("DONE!", Items(form).Last())
		End Using
	End Sub
End Class
