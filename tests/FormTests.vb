' Drives the real form through its own controls, against the stand-ins in stubs/. A reading run takes
' about 10 s of real time. No test may reach the form's Catch blocks: their End ends the runner.
Public Class FormTests

	Private Const Caption As String = "34410A, 34411A Example Program"
	Private Shared ReadOnly Instructions() As String = {
		"Select the I/O Type, enter instrument address, if needed;",
		"then click on ""Get Readings"". Measurement will take some time"}

	Private Shared Function Find(ByVal form As Form, ByVal name As String) As Object
		Return form.Controls.Find(name, True)(0)
	End Function

	Private Shared Function Listed(ByVal form As Form) As String()
		Return CType(Find(form, "List1"), ListBox).Items.Cast(Of String)().ToArray()
	End Function

	''' <summary>
	''' Clicks Get Readings and closes the message box that it shows; returns "caption: text" of that
	''' box, or Nothing when none was shown.
	''' </summary>
	Private Shared Function GetReadings(ByVal form As Form) As String
		Dim shown As String = Nothing
		Using timer As New Timer With {.Interval = 100}
			AddHandler timer.Tick,
				Sub()
					For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
						If box Is form Then Continue For
						' Mono's message box draws its text, which it keeps in the field msgbox_text.
						Dim field = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
						shown = box.Text & ": " & field.GetValue(box)
						box.Close()
					Next
				End Sub
			timer.Start()
			CType(Find(form, "GetReadings"), Button).PerformClick()
		End Using
		Return shown
	End Function

	Private Shared Function ShownForm() As Form
		Dim form As New VISAExample()
		form.Show()
		Return form
	End Function

	''' <summary>
	''' The list after a run: the heading, readings 1 to 10 as the volts in turn, an empty line and the
	''' instructions.
	''' </summary>
	Private Shared Function ReadingList(ByVal ParamArray volts() As String) As String()
		Dim lines As New List(Of String) From {"Rdng#" & vbTab & "Value"}
		For i As Integer = 0 To 9
			lines.Add((i + 1) & vbTab & volts(i Mod volts.Length))
		Next
		lines.Add("")
		lines.AddRange(Instructions)
		Return lines.ToArray()
	End Function

	<Fact>
	Public Sub StartsOnGpibWithTheInstructions()
		Using form = ShownForm()
			Assert.True(CType(Find(form, "GPIBType"), RadioButton).Checked)
			Assert.Equal(Instructions, Listed(form))
		End Using
	End Sub

	<Fact>
	Public Sub AnAddressWithNoInstrumentIsRefusedAndReset()
		Using form = ShownForm()
			Dim address = CType(Find(form, "gpibaddr"), TextBox)
			address.Text = "GPIB0::5"
			Assert.Equal(Caption & ": Unable to Open port; check address", GetReadings(form))
			Assert.Equal("GPIB0::22", address.Text)
			Assert.Empty(Listed(form))
		End Using
	End Sub

	''' <summary>
	''' Runs a test on a shown form with one of the multimeter's settings in the environment.
	''' </summary>
	Private Shared Sub WithSetting(ByVal name As String, ByVal value As String, ByVal test As Action(Of Form))
		Environment.SetEnvironmentVariable(name, value)
		Try
			Using form = ShownForm()
				test(form)
			End Using
		Finally
			Environment.SetEnvironmentVariable(name, Nothing)
		End Try
	End Sub

	<Fact>
	Public Sub ReadsOverGpibThenReopensOnTheNewIOType()
		WithSetting("DMM_VOLTS", "1.5,-2.25,3",
			Sub(form)
				Assert.Null(GetReadings(form))
				Assert.Equal(ReadingList("1.5", "-2.25", "3"), Listed(form))

				CType(Find(form, "LANType"), RadioButton).PerformClick()
				CType(Find(form, "lanaddr"), TextBox).Text = "TCPIP0::otherhost"
				Assert.Equal(Caption & ": Unable to Open port; check address", GetReadings(form))
			End Sub)
	End Sub

	<Fact>
	Public Sub ReadsOverLan()
		WithSetting("DMM_VOLTS", "0.5,-7",
			Sub(form)
				CType(Find(form, "LANType"), RadioButton).PerformClick()
				CType(Find(form, "lanaddr"), TextBox).Text = "TCPIP0::localhost"
				Assert.Null(GetReadings(form))
				Assert.Equal(ReadingList("0.5", "-7"), Listed(form))
			End Sub)
	End Sub

	<Fact>
	Public Sub RefusesAnotherModelOverUsb()
		WithSetting("DMM_MODEL", "34401A",
			Sub(form)
				CType(Find(form, "USBType"), RadioButton).PerformClick()
				Dim address = CType(Find(form, "usbaddr"), TextBox)
				address.Text = "USB0::2391::2567::" & LCase(Dmm.SerialNumber)
				Assert.Equal(Caption & ": Incorrect instrument addressed; use the correct address.", GetReadings(form))
				Assert.Equal("USB0::2391::2567::<sn>", address.Text)
			End Sub)
	End Sub

	''' <summary>
	''' End ends the process, so the built program runs as a child under the same display and xdotool
	''' clicks its Exit button, at its place in the window as laid out.
	''' </summary>
	<Fact>
	Public Sub ExitEndsTheProgram()
		Application.DoEvents() ' sends the X server what is left of this process's own closed windows
		Dim program = Process.Start("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.exe") & """")
		Try
			Dim window = Xdotool("search --sync --onlyvisible --name ""^VISA Example$"" getwindowgeometry --shell")
			Dim size = window.Split(ControlChars.Lf).Where(Function(line) line.Contains("=")) _
				.ToDictionary(Function(line) line.Split("="c)(0), Function(line) Val(line.Split("="c)(1)))
			' Exit is at (156, 304) and 96 x 32 in the form's 408 x 357 client area.
			Xdotool("mousemove --window " & size("WINDOW") & " " & CInt(204 * size("WIDTH") / 408) & " " & CInt(320 * size("HEIGHT") / 357) & " click 1")
			Assert.True(program.WaitForExit(5000))
			Assert.Equal(0, program.ExitCode)
		Finally
			If Not program.HasExited Then program.Kill()
		End Try
	End Sub

	Private Shared Function Xdotool(ByVal arguments As String) As String
		Dim run = Process.Start(New ProcessStartInfo("timeout", "20 xdotool " & arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
		Dim output = run.StandardOutput.ReadToEnd()
		run.WaitForExit()
		Return output
	End Function

End Class
