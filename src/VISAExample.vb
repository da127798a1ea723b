' Drives a SCPI instrument through VISA over GPIB, USB or LAN: it configures ten bus-triggered DC
' voltage readings, triggers them, waits for completion and lists the returned values. A Get
' Readings click runs RunProgram, which opens a session through OpenPort only when none is live,
' then calls Setup and Readings in that order. All methods share the form's fields, above all the
' session handle vi and the latest reply in ReturnedData. Text goes out through SendCmd and comes
' back through GetData. VISA I/O errors, exceptions and instrument errors end the whole process
' through End_Prog or End.
Option Strict Off
Option Explicit On
Imports System.Text

Public Class VISAExample

	Public Sub New()
		MyBase.New()
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub

	'
	' 34410A, 34411A VBNET_VISA_example
	'
    Dim videfaultRM, vi, errorStatus As Integer
    ''' <summary>
    ''' videfaultRM is the resource manager session and stays 0 until first opened. vi is the
    ''' instrument session used by every VISA call. errorStatus keeps only the last call's status.
    ''' </summary>
    Dim addr As String
	''' <summary>
	''' Tells RunProgram whether OpenPort must run. The I/O-type handlers reset it so the next run
	''' reopens with the new address.
	''' </summary>
	Dim connected As Boolean = False
    Dim ReturnedData As String
    ''' <summary>
    ''' Estimated measurement time in seconds, from trigger delay times sample count: 1 s times 10
    ''' samples gives 10.
    ''' </summary>
    Dim TotTime As Long


    Private Sub VISAExample_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		List1.Enabled = True
		List1.Visible = True
		List1.Items.Add("Select the I/O Type, enter instrument address, if needed;")
		List1.Items.Add("then click on ""Get Readings"". Measurement will take some time")
	End Sub
	
	''' <summary>
	''' Disables Get Readings for the measurement so a second run cannot interleave commands on the
	''' same session.
	''' </summary>
	Private Sub RunProgram()
		Try
			'
			' Connect to the device if not connected yet
			'
			If connected = False Then
				If OpenPort() = False Then Exit Sub
			End If

			GetReadings.Enabled = False

			Setup()
			Readings()

			GetReadings.Enabled = True
			EndProg.Focus()
		Catch ex As Exception
			MsgBox(ex.ToString, MsgBoxStyle.Critical Or MsgBoxStyle.OKOnly, "34410A, 34411A Example Program")
			If connected Then End_Prog()
			End
		End Try
	End Sub
	
	''' <summary>
	''' Each *OPC? query is read back so later commands wait until the earlier ones, including the
	''' reset, are complete.
	''' </summary>
	Private Sub Setup()
		Try
			'
			' Reset
			'
			SendCmd("*RST")
			SendCmd("*CLS")
			SendCmd("*OPC?")
			ReturnedData = GetData()
			'
			' Set up instrument to return sampled data (array)
			'
			SendCmd("*ESE 1") ' Enable the OPC bit
			' With the OPC event enabled into ESB, and ESB enabled in the service request mask,
			' completion also raises bit 64 of the status byte. Readings polls that bit on GPIB.
			SendCmd("*SRE 32") ' Enable the ESE bit
			SendCmd("*OPC?")
			ReturnedData = GetData()
			'
			SendCmd("CONFigure:VOLTage:DC 10")
			' With a BUS trigger source, INITiate only arms the instrument; sampling starts at the
			' *TRG sent in Readings.
			SendCmd("TRIGger:SOURce BUS")
			SendCmd("TRIGger:DELay 1")
			SendCmd("SAMPle:COUNt 10")
			SendCmd("INITiate")
			'
			' Query some of the parameters to determine an appropriate wait
			' interval after *trig
			'
			SendCmd("TRIGger:DELay?")
			' Val takes the leading number of the reply, and assigning it to a Long drops any
			' fraction.
			TotTime = Val(GetData())
			SendCmd("SAMPle:COUNt?")
			ReturnedData = GetData()
			TotTime = TotTime * Val(ReturnedData)
			Check_Error("Setup")
		Catch ex As Exception
			MsgBox(ex.ToString, MsgBoxStyle.Critical Or MsgBoxStyle.OKOnly, "34410A, 34411A Example Program")
			If connected Then End_Prog()
			End
		End Try
	End Sub
	
	Sub Readings() 'This subroutine makes and reports the measurements
		
        Dim cnt As Integer
		Dim ArrayPts As Integer
		Dim Reading() As Single
        Dim formatstring As String
		Dim opc As Short
		
		Try
			' Trigger the instrument and wait for a reading
			List1.Items.Add("Making measurements; please wait.")
			List1.Items.Add("Measurement time is about: " + LTrim(Str(TotTime)) + " seconds.")
			List1.Refresh()
			SendCmd("*TRG")
			' *OPC sets the OPC event bit only after all triggered samples finish, so the loops
			' below poll for it rather than blocking on one long read.
			SendCmd("*OPC") ' Assume failure for long read of *trig
			'
			' *OPC can take as long as the readings taken, so the short command
			' will time out before the readings are done.
			'
			' *ESR will stay at 0 if there is no error and *OPC has not completed
			' *ESR will time out if there is an error.
			'
			'           Thus a short timeout for *ESR
			'                         and a long timout for *OPC is needed.
			'
			If GPIBType.Checked Then
				Do ' The ESB bit is not available in the STB for LAN & USB
					errorStatus = visa32.viReadSTB(vi, opc)
				Loop While (opc And 64) <> 64
			Else
				' The OPC bit is the 1 in *ESR?; other event bits may be set with it. Reading *ESR?
				' clears the register, so each pass sees only new events.
				Do
					SendCmd("*ESR?")
					opc = Val(GetData())
				Loop While (opc And 1) <> 1
			End If
			'
			SendCmd("DATA:POINTs?")
			ArrayPts = Val(GetData())
			' VB upper bounds are inclusive, so this gives ArrayPts + 1 elements; only indexes 0
			' to ArrayPts - 1 are filled and listed.
			ReDim Reading(ArrayPts)
			'
			SendCmd("FORMat:DATA REAL,32")
			SendCmd("FORMat:BORDer NORMal")
			' For 10 points the format is "%10zb": ten 32-bit floats read as a binary block. This
			' matches the REAL,32 format and the NORMal byte order set just above.
			formatstring = "%" + LTrim(ArrayPts.ToString) + "zb"
			SendCmd("DATA:REMove? " + LTrim(ArrayPts.ToString))
			errorStatus = visa32.viScanf(vi, formatstring, Reading)
			' Drains what remains of the response after the binary block, so the next query starts
			' clean.
			ReturnedData = GetData()
			'
			' Display the data
			'
			List1.Items.Clear()
			List1.Items.Add("Rdng#" + Chr(9) + "Value")
			For cnt = 0 To (ArrayPts - 1)
				List1.Items.Add(LTrim(Str(cnt + 1)) + Chr(9) + Reading(cnt).ToString)
			Next cnt

			'
			Check_Error("Readings")
			'
			List1.Items.Add("")
			List1.Items.Add("Select the I/O Type, enter instrument address, if needed;")
			List1.Items.Add("then click on ""Get Readings"". Measurement will take some time")
		Catch ex As Exception
			MsgBox(ex.ToString, MsgBoxStyle.Critical Or MsgBoxStyle.OKOnly, "34410A, 34411A Example Program")
			If connected Then End_Prog()
			End
		End Try
	End Sub

    '
	Private Function OpenPort() As Boolean
		Try
			'
			If connected = True Then errorStatus = visa32.viClose(vi) ' Close previous connection
			' Open up communications
			If videfaultRM = 0 Then errorStatus = visa32.viOpenDefaultRM(videfaultRM)
			If GPIBType.Checked Then
				' Builds the VISA resource string from the box text; "GPIB0::22" becomes
				' "GPIB0::22::INSTR". LAN text is not upper-cased. If no type is checked, the
				' previous addr is reused.
				addr = gpibaddr.Text.ToUpper & "::INSTR"
			End If
			If USBType.Checked Then
				addr = usbaddr.Text.ToUpper & "::0::INSTR"
			End If
			If LANType.Checked Then
				addr = lanaddr.Text & "::inst0::INSTR"
			End If

			errorStatus = visa32.viOpen(videfaultRM, addr, VI_NULL, VI_NULL, vi)
			If errorStatus < VI_SUCCESS Then
				' Puts a template address back into the active box as a hint, then returns False
				' so RunProgram stops without ending the process.
				MsgBox("Unable to Open port; check address", MsgBoxStyle.Critical Or MsgBoxStyle.OKOnly, "34410A, 34411A Example Program")
				If GPIBType.Checked Then
					gpibaddr.Text = "GPIB0::22"
					gpibaddr.Refresh()
				End If
				If USBType.Checked Then
					usbaddr.Text = "USB0::2391::2567::<sn>"
					usbaddr.Refresh()
				End If
				If LANType.Checked Then
					lanaddr.Text = "TCPIP0::<IP>"
					lanaddr.Refresh()
				End If
				connected = False
				OpenPort = False
				Exit Function
			End If
			' Sets a 2000 ms I/O timeout. The *IDN? reply must contain one of the two model
			' strings, or the session is closed and the run refused.
			errorStatus = visa32.viSetAttribute(vi, VI_ATTR_TMO_VALUE, 2000)
			SendCmd("*IDN?")
			ReturnedData = GetData()
			If InStr(ReturnedData, "34410A") = 0 Then
				If InStr(ReturnedData, "34411A") = 0 Then
					MsgBox("Incorrect instrument addressed; use the correct address.", MsgBoxStyle.Critical Or MsgBoxStyle.OKOnly, "34410A, 34411A Example Program")
					If GPIBType.Checked Then
						gpibaddr.Text = "GPIB0::22"
						gpibaddr.Refresh()
					End If
					If USBType.Checked Then
						usbaddr.Text = "USB0::2391::2567::<sn>"
						usbaddr.Refresh()
					End If
					If LANType.Checked Then
						lanaddr.Text = "TCPIP0::<IP>"
						lanaddr.Refresh()
					End If
					errorStatus = visa32.viClose(vi)
					connected = False
					OpenPort = False
					Exit Function
				End If
			End If
			connected = True
			OpenPort = True
		Catch ex As Exception
			MsgBox(ex.ToString, MsgBoxStyle.Critical Or MsgBoxStyle.OKOnly, "34410A, 34411A Example Program")
			If connected Then End_Prog()
			End
		End Try
    End Function

    Private Sub SendCmd(ByVal SCPICmd As String)
		Try
			' Appends a linefeed as the message terminator. On a VISA error, End_Prog ends the
			' process.
			errorStatus = visa32.viPrintf(vi, SCPICmd + Chr(10))
			If errorStatus < VI_SUCCESS Then
				MsgBox("I/O Error", MsgBoxStyle.Critical Or MsgBoxStyle.OKOnly, "34410A, 34411A Example Program")
				End_Prog()
				Exit Sub
			End If
		Catch ex As Exception
			MsgBox(ex.ToString, MsgBoxStyle.Critical Or MsgBoxStyle.OKOnly, "34410A, 34411A Example Program")
			If connected Then End_Prog()
			End
		End Try
	End Sub
	
	Public Function GetData() As String
		'
		Dim ReadResult As New StringBuilder(2048)
		Dim ret As String
		
		Try
			' Reads up to 2048 characters of one response into the builder.
			errorStatus = visa32.viScanf(vi, "%2048t", ReadResult)
			'
			If errorStatus < VI_SUCCESS Then
				MsgBox("I/O Error", MsgBoxStyle.Critical Or MsgBoxStyle.OKOnly, "34410A, 34411A Example Program")
				End_Prog()
			End If
			'
			ret = ReadResult.ToString
			' Cuts the reply at its first linefeed. For "+1.0E+00" plus a linefeed, InStr gives 9
			' (1-based), so Remove starts at index 8 and drops that character and anything after
			' it.
			If InStr(ret, Chr(10)) Then
				ret = ret.Remove(InStr(ret, Chr(10)) - 1, Len(ret) - InStr(ret, Chr(10)) + 1)
			End If
			GetData = ret
		Catch ex As Exception
			MsgBox(ex.ToString, MsgBoxStyle.Critical Or MsgBoxStyle.OKOnly, "34410A, 34411A Example Program")
			If connected Then End_Prog()
			End
		End Try
	End Function
	
	Public Sub Check_Error(ByVal msg As String)
		Dim errnum As Integer
        Dim ErrStr As String
        Dim icnt As Integer
		Dim ErrMsg As String
		Try
			SendCmd("SYSTem:ERRor?")
			ErrStr = GetData()
			' Each reply is a code, a comma and a message; Val takes the leading code, so
			' "-113,..." gives -113. Zero means the error queue is empty.
			errnum = Val(ErrStr)
			icnt = 0
			' Shows and pops each queued error until the queue is empty. Finding any error clears
			' the status and ends the program.
			Do While errnum <> 0
				icnt = 1
				ErrMsg = "Error in: " + msg + Chr(10)
				ErrMsg = ErrMsg + "Error Number: " + Str(errnum) + Chr(10)
				ErrMsg = ErrMsg + "Error Message: " + ErrStr
				MsgBox(ErrMsg, MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "34410A, 34411A Example Program")
				SendCmd("SYSTem:ERRor?")
				ErrStr = GetData()
				errnum = Val(ErrStr)
			Loop 
			If icnt <> 0 Then
				SendCmd("*CLS")
				End_Prog()
			End If
		Catch ex As Exception
			MsgBox(ex.ToString, MsgBoxStyle.Critical Or MsgBoxStyle.OKOnly, "34410A, 34411A Example Program")
			If connected Then End_Prog()
			End
		End Try
	End Sub
	
	Public Sub End_Prog()
		' Both sessions are closed only when connected, but End terminates the process in every
		' case.
		If connected Then
			errorStatus = visa32.viClose(vi)
			errorStatus = visa32.viClose(videfaultRM)
		End If
		End
	End Sub

    Private Sub SelectIO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Reopens the session from the current type and address, ignoring whether it succeeded.
        OpenPort()

    End Sub
	
	Private Sub GetReadings_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles GetReadings.Click
        List1.Items.Clear()
        RunProgram()
	End Sub
	
	Private Sub EndProg_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles EndProg.Click
		End_Prog()
	End Sub
	
	Private Sub GPIBType_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles GPIBType.CheckedChanged
		' Closing on a type change forces RunProgram to reopen with the new address; the resource
		' manager stays open.
		If connected Then errorStatus = visa32.viClose(vi)
		connected = False
	End Sub
	
	Private Sub USBType_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles USBType.CheckedChanged
		If connected Then errorStatus = visa32.viClose(vi)
		connected = False
	End Sub
	
	Private Sub LANType_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles LANType.CheckedChanged
        If connected Then errorStatus = visa32.viClose(vi)
        connected = False
    End Sub

End Class
