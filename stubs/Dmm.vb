' Stand-in for the 34410A/34411A digital multimeter (a device that cannot be had here): it executes the
' SCPI commands that the form sends, and no more.
'
' One instrument on all three interfaces: GPIB0::22, USB0::2391::2567::MY12345678 and TCPIP0::localhost
' (or 127.0.0.1). Read when they are used: DMM_VOLTS, the DC volts on its input, comma-separated, one
' taken per sample in turn (default 0); DMM_MODEL, the model that *IDN? names (default 34410A).

Public Class Dmm
	Implements IInstrument

	Public Const SerialNumber As String = "MY12345678"

	Private ReadOnly Output As New List(Of Byte)
	Private ReadOnly Errors As New Queue(Of String)
	Private ReadOnly Memory As New List(Of Single)
	Private EventStatus, EventEnable, ServiceEnable As Integer
	Private TriggerSource As String
	Private TriggerDelay As Double
	Private SampleCount As Integer
	' Armed from INITiate until its readings are all taken; TriggeredAt is Nothing until the trigger.
	Private Armed, OpcPending As Boolean
	Private TriggeredAt As DateTime?
	Private Taken As Integer

	Public Sub New()
		Reset()
	End Sub

	Private Sub Reset()
		TriggerSource = "IMMEDIATE"
		TriggerDelay = 0
		SampleCount = 1
		Armed = False
		OpcPending = False
		Memory.Clear()
	End Sub

	Public Function AnswersAt(ByVal address As String) As Boolean Implements IInstrument.AnswersAt
		Return address = "GPIB0::22" OrElse address = "USB0::2391::2567::" & SerialNumber _
			OrElse LCase(address) = "tcpip0::localhost" OrElse address = "TCPIP0::127.0.0.1"
	End Function

	''' <summary>
	''' Takes the readings that are due by now, one each trigger delay after the trigger.
	''' </summary>
	Private Sub Measure()
		If Not Armed OrElse Not TriggeredAt.HasValue Then Return
		Dim due As Integer = SampleCount
		If TriggerDelay > 0 Then due = Math.Min(SampleCount, Int((DateTime.Now - TriggeredAt.Value).TotalSeconds / TriggerDelay))
		Do While Taken < due
			Dim volts() As String = If(Environment.GetEnvironmentVariable("DMM_VOLTS"), "0").Split(","c)
			Memory.Add(CSng(Val(volts(Taken Mod volts.Length))))
			Taken += 1
		Loop
		If Taken = SampleCount Then
			Armed = False
			If OpcPending Then EventStatus = EventStatus Or 1 : OpcPending = False
		End If
	End Sub

	Public Sub Take(ByVal message As String) Implements IInstrument.Take
		Measure()
		message = message.Trim()
		Dim space As Integer = message.IndexOf(" "c)
		Dim header As String = UCase(If(space < 0, message, message.Substring(0, space)))
		Dim value As String = If(space < 0, "", message.Substring(space + 1))
		Select Case header
			Case "*RST" : Reset()
			Case "*CLS" : EventStatus = 0 : Errors.Clear()
			Case "*OPC?" : Answer("1")
			Case "*OPC" : If Armed Then OpcPending = True Else EventStatus = EventStatus Or 1
			Case "*ESE" : EventEnable = Val(value)
			Case "*SRE" : ServiceEnable = Val(value)
			Case "*ESR?" : Answer(EventStatus.ToString("+0")) : EventStatus = 0
			Case "*IDN?" : Answer("Stand-in multimeter," & If(Environment.GetEnvironmentVariable("DMM_MODEL"), "34410A") & "," & SerialNumber & ",1.0")
			Case "*TRG" : If Armed AndAlso TriggerSource = "BUS" Then TriggeredAt = DateTime.Now
			Case "CONFIGURE:VOLTAGE:DC", "FORMAT:DATA", "FORMAT:BORDER" ' DC volts, REAL,32 and NORMal are all it has
			Case "TRIGGER:SOURCE" : TriggerSource = UCase(value)
			Case "TRIGGER:DELAY" : TriggerDelay = Val(value)
			Case "TRIGGER:DELAY?" : Answer(TriggerDelay.ToString("+0.00000000E+00;-0.00000000E+00", Globalization.CultureInfo.InvariantCulture))
			Case "SAMPLE:COUNT" : SampleCount = Val(value)
			Case "SAMPLE:COUNT?" : Answer(SampleCount.ToString("+0"))
			Case "INITIATE"
				Memory.Clear()
				Taken = 0
				Armed = True
				TriggeredAt = Nothing
				If TriggerSource <> "BUS" Then TriggeredAt = DateTime.Now
			Case "DATA:POINTS?" : Answer(Memory.Count.ToString("+0"))
			Case "DATA:REMOVE?" : Remove(Val(value))
			Case "SYSTEM:ERROR?" : Answer(If(Errors.Count > 0, Errors.Dequeue(), "+0,""No error"""))
			Case Else : Errors.Enqueue("-113,""Undefined header""")
		End Select
	End Sub

	Private Sub Answer(ByVal text As String)
		Output.AddRange(Encoding.ASCII.GetBytes(text & vbLf))
	End Sub

	''' <summary>
	''' Answers the oldest readings as one definite-length block of big-endian 32-bit floats, then LF.
	''' </summary>
	Private Sub Remove(ByVal count As Integer)
		count = Math.Min(count, Memory.Count)
		Dim size As String = (4 * count).ToString()
		Output.AddRange(Encoding.ASCII.GetBytes("#" & size.Length & size))
		For Each reading As Single In Memory.GetRange(0, count)
			Dim bytes() As Byte = BitConverter.GetBytes(reading)
			If BitConverter.IsLittleEndian Then Array.Reverse(bytes)
			Output.AddRange(bytes)
		Next
		Memory.RemoveRange(0, count)
		Output.Add(10)
	End Sub

	Public Function Reply() As Byte() Implements IInstrument.Reply
		Dim bytes() As Byte = Output.ToArray()
		Output.Clear()
		Return bytes
	End Function

	''' <summary>
	''' Bit 32 (ESB) while the event register AND *ESE is not zero; bit 64 while the rest AND *SRE is not zero.
	''' </summary>
	Public Function StatusByte() As Byte Implements IInstrument.StatusByte
		Measure()
		Dim status As Integer = If((EventStatus And EventEnable) <> 0, 32, 0)
		If (status And ServiceEnable) <> 0 Then status = status Or 64
		Return status
	End Function

End Class
