' Stand-in for the VISA I/O library (a Windows DLL that cannot be had here): only what the form calls.
'
' Sessions are numbered. A session opened by viOpen talks to the instrument that answers at the
' resource's address; each function returns a VISA status, negative on error.

''' <summary>
''' The link between the library and an instrument: it takes a message, hands back its reply and
''' gives its status byte.
''' </summary>
Public Interface IInstrument
	Function AnswersAt(ByVal address As String) As Boolean
	Sub Take(ByVal message As String)
	Function Reply() As Byte()
	Function StatusByte() As Byte
End Interface

Public Module visa32

	Public Const VI_SUCCESS As Integer = 0
	Public Const VI_NULL As Integer = 0
	Public Const VI_ATTR_TMO_VALUE As Integer = &H3FFF001A
	Public Const VI_ERROR_INV_OBJECT As Integer = &HBFFF000E
	Public Const VI_ERROR_RSRC_NFOUND As Integer = &HBFFF0011
	Public Const VI_ERROR_TMO As Integer = &HBFFF0015

	Private Class Session
		Public Instrument As IInstrument ' Nothing for a resource manager session
		Public Timeout As Integer = 2000
		Public Received As New List(Of Byte)
	End Class

	Private ReadOnly Instruments() As IInstrument = {New Dmm()}
	Private ReadOnly Sessions As New Dictionary(Of Integer, Session)
	Private LastSession As Integer = 0

	Private Function NewSession(ByVal instrument As IInstrument) As Integer
		LastSession += 1
		Sessions(LastSession) = New Session With {.Instrument = instrument}
		Return LastSession
	End Function

	Private Function Device(ByVal vi As Integer) As Session
		Dim found As Session = Nothing
		If Sessions.TryGetValue(vi, found) AndAlso found.Instrument IsNot Nothing Then Return found
		Return Nothing
	End Function

	Public Function viOpenDefaultRM(ByRef sesn As Integer) As Integer
		sesn = NewSession(Nothing)
		Return VI_SUCCESS
	End Function

	''' <summary>
	''' Opens GPIB&lt;board&gt;::&lt;primary&gt;::INSTR, USB&lt;board&gt;::&lt;vendor&gt;::&lt;product&gt;::&lt;serial&gt;::0::INSTR
	''' or TCPIP&lt;board&gt;::&lt;host&gt;::inst0::INSTR on the instrument at that address.
	''' </summary>
	Public Function viOpen(ByVal sesn As Integer, ByVal rsrcName As String, ByVal accessMode As Integer, ByVal timeout As Integer, ByRef vi As Integer) As Integer
		If Not Sessions.ContainsKey(sesn) OrElse Sessions(sesn).Instrument IsNot Nothing Then Return VI_ERROR_INV_OBJECT
		Dim address As String = Nothing
		Dim parts() As String = rsrcName.Split(New String() {"::"}, StringSplitOptions.None)
		Dim kind As String = parts(0).TrimEnd("0123456789".ToCharArray()).ToUpper()
		Dim board As Integer = Val(parts(0).Substring(kind.Length))
		If UCase(parts(parts.Length - 1)) <> "INSTR" Then Return VI_ERROR_RSRC_NFOUND
		Dim numbers(1) As Integer
		Select Case kind
			Case "GPIB"
				If parts.Length = 3 AndAlso Integer.TryParse(parts(1), numbers(0)) Then address = numbers(0).ToString()
			Case "USB"
				If parts.Length = 6 AndAlso Integer.TryParse(parts(1), numbers(0)) AndAlso Integer.TryParse(parts(2), numbers(1)) _
					AndAlso parts(4) = "0" Then address = numbers(0) & "::" & numbers(1) & "::" & parts(3)
			Case "TCPIP"
				If parts.Length = 4 AndAlso LCase(parts(2)) = "inst0" Then address = parts(1)
		End Select
		If address Is Nothing Then Return VI_ERROR_RSRC_NFOUND
		address = kind & board & "::" & address
		For Each instrument As IInstrument In Instruments
			If instrument.AnswersAt(address) Then
				vi = NewSession(instrument)
				Return VI_SUCCESS
			End If
		Next
		Return VI_ERROR_RSRC_NFOUND
	End Function

	Public Function viClose(ByVal vi As Integer) As Integer
		Return If(Sessions.Remove(vi), VI_SUCCESS, VI_ERROR_INV_OBJECT)
	End Function

	Public Function viSetAttribute(ByVal vi As Integer, ByVal attribute As Integer, ByVal value As Integer) As Integer
		Dim session As Session = Device(vi)
		If session Is Nothing Then Return VI_ERROR_INV_OBJECT
		If attribute = VI_ATTR_TMO_VALUE Then session.Timeout = value
		Return VI_SUCCESS
	End Function

	Public Function viPrintf(ByVal vi As Integer, ByVal text As String) As Integer
		Dim session As Session = Device(vi)
		If session Is Nothing Then Return VI_ERROR_INV_OBJECT
		session.Instrument.Take(text)
		Return VI_SUCCESS
	End Function

	''' <summary>
	''' Gathers the instrument's reply; with nothing waiting it waits out the session's timeout.
	''' </summary>
	Private Function Receive(ByVal vi As Integer, ByRef session As Session) As Integer
		session = Device(vi)
		If session Is Nothing Then Return VI_ERROR_INV_OBJECT
		Dim deadline As DateTime = DateTime.Now.AddMilliseconds(session.Timeout)
		Do
			session.Received.AddRange(session.Instrument.Reply())
			If session.Received.Count > 0 Then Return VI_SUCCESS
			System.Threading.Thread.Sleep(10)
		Loop While DateTime.Now < deadline
		Return VI_ERROR_TMO
	End Function

	Private Function Count(ByVal format As String) As Integer
		Return Val(format.Substring(1))
	End Function

	''' <summary>
	''' %&lt;N&gt;t: reads the reply, through its LF, up to N characters.
	''' </summary>
	Public Function viScanf(ByVal vi As Integer, ByVal format As String, ByVal text As StringBuilder) As Integer
		Dim session As Session = Nothing
		Dim status As Integer = Receive(vi, session)
		If status < VI_SUCCESS Then Return status
		Dim length As Integer = session.Received.IndexOf(CByte(10)) + 1
		If length = 0 Then length = session.Received.Count
		length = Math.Min(length, Count(format))
		text.Append(Encoding.ASCII.GetString(session.Received.ToArray(), 0, length))
		session.Received.RemoveRange(0, length)
		Return VI_SUCCESS
	End Function

	''' <summary>
	''' %&lt;N&gt;zb: reads a definite-length block (#, the length of the byte count, the byte count,
	''' the bytes) of big-endian 32-bit floats, at most N of them. What follows the block is left.
	''' </summary>
	Public Function viScanf(ByVal vi As Integer, ByVal format As String, ByVal data() As Single) As Integer
		Dim session As Session = Nothing
		Dim status As Integer = Receive(vi, session)
		If status < VI_SUCCESS Then Return status
		Dim bytes() As Byte = session.Received.ToArray()
		Dim digits As Integer = bytes(1) - Asc("0")
		Dim size As Integer = Val(Encoding.ASCII.GetString(bytes, 2, digits))
		Dim start As Integer = 2 + digits
		For i As Integer = 0 To Math.Min(Math.Min(size \ 4, Count(format)), data.Length) - 1
			Dim value(3) As Byte
			Array.Copy(bytes, start + 4 * i, value, 0, 4)
			If BitConverter.IsLittleEndian Then Array.Reverse(value)
			data(i) = BitConverter.ToSingle(value, 0)
		Next
		session.Received.RemoveRange(0, start + size)
		Return VI_SUCCESS
	End Function

	Public Function viReadSTB(ByVal vi As Integer, ByRef status As Short) As Integer
		Dim session As Session = Device(vi)
		If session Is Nothing Then Return VI_ERROR_INV_OBJECT
		status = session.Instrument.StatusByte()
		Return VI_SUCCESS
	End Function

End Module
