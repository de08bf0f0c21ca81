' Stand-in for the OPOS POS printer's control object, service object and the printer itself.
' A logical device is a folder under the folder that OPOS_DEVICES names; what the printer would
' print is laid out as text and appended to receipt.txt there, and a file named cover-open there
' means the printer's cover is open. See README.md.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports OposPOSPrinter_CCO.OPOSPOSPrinterConst

Namespace POS.Devices

    Public Interface OPOSPOSPrinter
        Event StatusUpdateEvent(Data As Integer)
        ''' <summary>
        ''' Any value a handler writes to pErrorResponse is ignored by this stub; the failed output
        ''' is simply dropped, whereas OPOS retries the output when the application answers
        ''' OPOS_ER_RETRY.
        ''' </summary>
        Event ErrorEvent(ResultCode As Integer, ResultCodeExtended As Integer, ErrorLocus As Integer, ByRef pErrorResponse As Integer)
        Event OutputCompleteEvent(OutputID As Integer)
        Property AsyncMode As Boolean
        Property BinaryConversion As Integer
        Property DeviceEnabled As Boolean
        Property RecLetterQuality As Boolean
        ReadOnly Property RecLineWidth As Integer
        ReadOnly Property ResultCode As Integer
        ReadOnly Property ResultCodeExtended As Integer
        Function Open(DeviceName As String) As Integer
        Function ClaimDevice(Timeout As Integer) As Integer
        Function ReleaseDevice() As Integer
        Function Close() As Integer
        Function ClearOutput() As Integer
        Function TransactionPrint(Station As Integer, Control As Integer) As Integer
        Function PrintNormal(Station As Integer, Data As String) As Integer
        Function PrintBarCode(Station As Integer, Data As String, Symbology As Integer, Height As Integer, Width As Integer, Alignment As Integer, TextPosition As Integer) As Integer
        Function SetBitmap(BitmapNumber As Integer, Station As Integer, FileName As String, Width As Integer, Alignment As Integer) As Integer
        Function PrintBitmap(Station As Integer, FileName As String, Width As Integer, Alignment As Integer) As Integer
        Function PrintMemoryBitmap(Station As Integer, Data As String, Type As Integer, Width As Integer, Alignment As Integer) As Integer
    End Interface

    ''' <summary>
    ''' Methods return an OPOS result code and set ResultCode; none throws. Events are posted to the
    ''' thread that opened the device, after the call that caused them has returned.
    ''' </summary>
    Public Class OPOSPOSPrinterClass
        Implements OPOSPOSPrinter

        Private Const LineChars As Integer = 42
        Private Shared ReadOnly Claims As New Dictionary(Of String, OPOSPOSPrinterClass)
        Private Shared ReadOnly Symbologies As New Dictionary(Of Integer, String) From {
            {PTR_BCS_ITF, "Interleaved 2 of 5"}, {PTR_BCS_Codabar, "Codabar"}, {PTR_BCS_Code39, "Code 39"},
            {PTR_BCS_Code93, "Code 93"}, {PTR_BCS_Code128, "Code 128"}}
        Private Shared ReadOnly EscapeSequence As New Regex("\G\x1B\|(\d*)([a-z]*)([A-Z])")

        Private _folder As String
        Private _context As SynchronizationContext
        Private _claimed As Boolean
        Private _enabled As Boolean
        Private _coverOpen As Boolean
        Private _transaction As List(Of String)
        Private ReadOnly _pending As New Dictionary(Of Integer, List(Of String))
        Private ReadOnly _bitmaps As New Dictionary(Of Integer, String)
        Private _outputID As Integer

        Public Event StatusUpdateEvent(Data As Integer) Implements OPOSPOSPrinter.StatusUpdateEvent
        Public Event ErrorEvent(ResultCode As Integer, ResultCodeExtended As Integer, ErrorLocus As Integer, ByRef pErrorResponse As Integer) Implements OPOSPOSPrinter.ErrorEvent
        Public Event OutputCompleteEvent(OutputID As Integer) Implements OPOSPOSPrinter.OutputCompleteEvent

        Public Property AsyncMode As Boolean Implements OPOSPOSPrinter.AsyncMode
        Public Property BinaryConversion As Integer Implements OPOSPOSPrinter.BinaryConversion
        ''' <summary>
        ''' RecLetterQuality is stored but changes nothing in the printed text here, whereas OPOS
        ''' uses it to select print quality.
        ''' </summary>
        Public Property RecLetterQuality As Boolean Implements OPOSPOSPrinter.RecLetterQuality
        ''' <summary>
        ''' RecLineWidth is a fixed 512 dots in this stub, whereas OPOS reports the width of the
        ''' open printer's receipt station.
        ''' </summary>
        Public ReadOnly Property RecLineWidth As Integer = 512 Implements OPOSPOSPrinter.RecLineWidth
        Public ReadOnly Property ResultCode As Integer Implements OPOSPOSPrinter.ResultCode
        Public ReadOnly Property ResultCodeExtended As Integer Implements OPOSPOSPrinter.ResultCodeExtended

        Public Property DeviceEnabled As Boolean Implements OPOSPOSPrinter.DeviceEnabled
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                If Done(State(False)) = OPOS_SUCCESS Then
                    _enabled = value
                    If value Then CoverOpen()
                End If
            End Set
        End Property

        Public Function Open(DeviceName As String) As Integer Implements OPOSPOSPrinter.Open
            If _folder IsNot Nothing Then Return Done(OPOS_E_ILLEGAL)
            Dim root As String = Environment.GetEnvironmentVariable("OPOS_DEVICES")
            If String.IsNullOrEmpty(root) OrElse String.IsNullOrEmpty(DeviceName) OrElse
                Not Directory.Exists(Path.Combine(root, DeviceName)) Then Return Done(OPOS_E_NOEXIST)
            _folder = Path.GetFullPath(Path.Combine(root, DeviceName))
            _context = If(SynchronizationContext.Current, New SynchronizationContext())
            Return Done(OPOS_SUCCESS)
        End Function

        ''' <summary>One control object at a time holds a device's claim.</summary>
        Public Function ClaimDevice(Timeout As Integer) As Integer Implements OPOSPOSPrinter.ClaimDevice
            If _folder Is Nothing Then Return Done(OPOS_E_CLOSED)
            Dim holder As OPOSPOSPrinterClass = Nothing
            If Claims.TryGetValue(_folder, holder) AndAlso holder IsNot Me Then Return Done(OPOS_E_CLAIMED)
            Claims(_folder) = Me
            _claimed = True
            Return Done(OPOS_SUCCESS)
        End Function

        Public Function ReleaseDevice() As Integer Implements OPOSPOSPrinter.ReleaseDevice
            If Done(State(False)) = OPOS_SUCCESS Then
                Claims.Remove(_folder)
                _claimed = False
                _enabled = False
            End If
            Return ResultCode
        End Function

        Public Function Close() As Integer Implements OPOSPOSPrinter.Close
            If _folder Is Nothing Then Return Done(OPOS_E_CLOSED)
            If _claimed Then ReleaseDevice()
            ClearOutput()
            _bitmaps.Clear()
            _folder = Nothing
            Return Done(OPOS_SUCCESS)
        End Function

        ''' <summary>Drops the open transaction's output and any asynchronous output not yet printed.</summary>
        Public Function ClearOutput() As Integer Implements OPOSPOSPrinter.ClearOutput
            _transaction = Nothing
            _pending.Clear()
            Return Done(OPOS_SUCCESS)
        End Function

        ''' <summary>PTR_TP_TRANSACTION starts buffering the output; PTR_TP_NORMAL prints what was buffered.</summary>
        Public Function TransactionPrint(Station As Integer, Control As Integer) As Integer Implements OPOSPOSPrinter.TransactionPrint
            If Done(State(True)) <> OPOS_SUCCESS Then Return ResultCode
            If Control = PTR_TP_TRANSACTION Then
                _transaction = New List(Of String)
                Return ResultCode
            End If
            If Control <> PTR_TP_NORMAL OrElse _transaction Is Nothing Then Return Done(OPOS_E_ILLEGAL)
            Dim lines As List(Of String) = _transaction
            _transaction = Nothing
            Return Output(lines)
        End Function

        Public Function PrintNormal(Station As Integer, Data As String) As Integer Implements OPOSPOSPrinter.PrintNormal
            Return Output(Layout(Data))
        End Function

        Public Function PrintBarCode(Station As Integer, Data As String, Symbology As Integer, Height As Integer, Width As Integer, Alignment As Integer, TextPosition As Integer) As Integer Implements OPOSPOSPrinter.PrintBarCode
            ' Height is ignored and Width is only compared with RecLineWidth, whereas OPOS sizes
            ' the printed barcode from both.
            If Not Symbologies.ContainsKey(Symbology) OrElse String.IsNullOrEmpty(Data) OrElse Width > RecLineWidth Then Return Done(OPOS_E_ILLEGAL)
            Dim lines As New List(Of String)
            AddLine(lines, "[" & Symbologies(Symbology) & " barcode " & Data & "]", Alignment)
            If TextPosition = PTR_BC_TEXT_BELOW Then AddLine(lines, Data, Alignment)
            Return Output(lines)
        End Function

        ''' <summary>Stores the bitmap as BitmapNumber, which ESC|nB then prints.</summary>
        Public Function SetBitmap(BitmapNumber As Integer, Station As Integer, FileName As String, Width As Integer, Alignment As Integer) As Integer Implements OPOSPOSPrinter.SetBitmap
            Dim lines As List(Of String) = BitmapFile(FileName, Width, Alignment)
            If lines IsNot Nothing Then _bitmaps(BitmapNumber) = lines(0)
            Return ResultCode
        End Function

        Public Function PrintBitmap(Station As Integer, FileName As String, Width As Integer, Alignment As Integer) As Integer Implements OPOSPOSPrinter.PrintBitmap
            Dim lines As List(Of String) = BitmapFile(FileName, Width, Alignment)
            Return If(lines Is Nothing, ResultCode, Output(lines))
        End Function

        ''' <summary>With BinaryConversion OPOS_BC_DECIMAL, Data holds each byte as three decimal digits.</summary>
        Public Function PrintMemoryBitmap(Station As Integer, Data As String, Type As Integer, Width As Integer, Alignment As Integer) As Integer Implements OPOSPOSPrinter.PrintMemoryBitmap
            Dim bytes As Byte()
            If BinaryConversion = OPOS_BC_DECIMAL Then
                If Data.Length Mod 3 <> 0 Then Return Done(OPOS_E_ILLEGAL)
                bytes = New Byte(Data.Length \ 3 - 1) {}
                For i As Integer = 0 To bytes.Length - 1
                    If Not Byte.TryParse(Data.Substring(i * 3, 3), bytes(i)) Then Return Done(OPOS_E_ILLEGAL)
                Next
            Else
                bytes = Encoding.GetEncoding(28591).GetBytes(Data)
            End If
            If Type <> PTR_BMT_BMP OrElse bytes.Length < 2 OrElse bytes(0) <> AscW("B"c) OrElse bytes(1) <> AscW("M"c) Then
                Return Done(OPOS_E_EXTENDED, OPOS_EPTR_BADFORMAT)
            End If
            Dim lines As List(Of String) = BitmapLines(New MemoryStream(bytes), Width, Alignment)
            Return If(lines Is Nothing, ResultCode, Output(lines))
        End Function

        Private Function Done(code As Integer, Optional extended As Integer = 0) As Integer
            _ResultCode = code
            _ResultCodeExtended = extended
            Return code
        End Function

        Private Function State(needEnabled As Boolean) As Integer
            If _folder Is Nothing Then Return OPOS_E_CLOSED
            If Not _claimed Then Return OPOS_E_NOTCLAIMED
            If needEnabled AndAlso Not _enabled Then Return OPOS_E_DISABLED
            Return OPOS_SUCCESS
        End Function

        ''' <summary>Looks at the cover, and raises StatusUpdateEvent when it has changed.</summary>
        Private Function CoverOpen() As Boolean
            Dim isOpen As Boolean = File.Exists(Path.Combine(_folder, "cover-open"))
            If isOpen <> _coverOpen Then
                _coverOpen = isOpen
                _context.Post(Sub(s) RaiseEvent StatusUpdateEvent(If(isOpen, PTR_SUE_COVER_OPEN, PTR_SUE_COVER_OK)), Nothing)
            End If
            Return isOpen
        End Function

        ''' <summary>Buffers the lines in the open transaction, queues them in AsyncMode, or else prints them.</summary>
        Private Function Output(lines As List(Of String)) As Integer
            If Done(State(True)) <> OPOS_SUCCESS Then Return ResultCode
            If _transaction IsNot Nothing Then
                _transaction.AddRange(lines)
            ElseIf AsyncMode Then
                _outputID += 1
                Dim id As Integer = _outputID
                _pending(id) = lines
                _context.Post(Sub(s) PrintPending(id), Nothing)
            Else
                Print(lines)
            End If
            Return ResultCode
        End Function

        Private Sub PrintPending(id As Integer)
            Dim lines As List(Of String) = Nothing
            If Not _pending.TryGetValue(id, lines) Then Return
            _pending.Remove(id)
            If Print(lines) = OPOS_SUCCESS Then
                RaiseEvent OutputCompleteEvent(id)
            Else
                Dim response As Integer = OPOS_ER_CLEAR
                RaiseEvent ErrorEvent(ResultCode, ResultCodeExtended, OPOS_EL_OUTPUT, response)
            End If
        End Sub

        Private Function Print(lines As List(Of String)) As Integer
            If CoverOpen() Then Return Done(OPOS_E_EXTENDED, OPOS_EPTR_COVER_OPEN)
            File.AppendAllLines(Path.Combine(_folder, "receipt.txt"), lines)
            Return Done(OPOS_SUCCESS)
        End Function

        ''' <summary>
        ''' Lays text out as printed lines. ESC|cA centres and ESC|rA right-aligns the line, ESC|fP
        ''' cuts the paper and ESC|nB prints stored bitmap n; other escape sequences are dropped, and
        ''' other control bytes are shown as hex, like &lt;1C&gt;.
        ''' </summary>
        Private Function Layout(data As String) As List(Of String)
            Dim lines As New List(Of String)
            Dim text As New StringBuilder()
            Dim alignment As Integer = 0
            Dim i As Integer = 0
            While i < data.Length
                Dim escape As Match = EscapeSequence.Match(data, i)
                If escape.Success Then
                    Dim bitmap As String = Nothing
                    Select Case escape.Groups(3).Value
                        Case "A"
                            alignment = If(escape.Groups(2).Value = "c", PTR_BC_CENTER, If(escape.Groups(2).Value = "r", PTR_BC_RIGHT, 0))
                        Case "P"
                            lines.Add(New String("-"c, LineChars - 4) & " cut")
                        Case "B"
                            If _bitmaps.TryGetValue(CInt(Val(escape.Groups(1).Value)), bitmap) Then lines.Add(bitmap)
                    End Select
                    i += escape.Length
                    Continue While
                End If
                Dim c As Char = data(i)
                If c = vbLf Then
                    AddLine(lines, text.ToString(), alignment)
                    text.Clear()
                    alignment = 0
                ElseIf c = vbCr AndAlso i + 1 < data.Length AndAlso data(i + 1) = vbLf Then
                    ' the LF that follows ends the line
                ElseIf c < " "c Then
                    text.AppendFormat("<{0:X2}>", AscW(c))
                Else
                    text.Append(c)
                End If
                i += 1
            End While
            If text.Length > 0 Then AddLine(lines, text.ToString(), alignment)
            Return lines
        End Function

        ''' <summary>Adds text in lines of LineChars characters, aligned as asked.</summary>
        Private Shared Sub AddLine(lines As List(Of String), text As String, alignment As Integer)
            Do
                Dim part As String = text.Substring(0, Math.Min(LineChars, text.Length))
                text = text.Substring(part.Length)
                If alignment = PTR_BC_CENTER Then part = part.PadLeft((LineChars + part.Length) \ 2)
                If alignment = PTR_BC_RIGHT Then part = part.PadLeft(LineChars)
                lines.Add(part)
            Loop While text.Length > 0
        End Sub

        Private Function BitmapFile(FileName As String, Width As Integer, Alignment As Integer) As List(Of String)
            If File.Exists(FileName) Then Return BitmapLines(File.OpenRead(FileName), Width, Alignment)
            Done(OPOS_E_NOEXIST)
            Return Nothing
        End Function

        ''' <summary>
        ''' Loads the image as the printer would, and lays it out as a line giving its size in dots;
        ''' Nothing, with ResultCode set, when it does not load or is wider than RecLineWidth.
        ''' </summary>
        Private Function BitmapLines(source As Stream, Width As Integer, Alignment As Integer) As List(Of String)
            Dim size As Size
            Try
                Using source
                    Using image As Image = Image.FromStream(source)
                        size = If(Width = PTR_BM_ASIS, image.Size, New Size(Width, image.Height * Width \ image.Width))
                    End Using
                End Using
            Catch ex As ArgumentException
                Done(OPOS_E_EXTENDED, OPOS_EPTR_BADFORMAT)
                Return Nothing
            End Try
            If size.Width > RecLineWidth Then
                Done(OPOS_E_EXTENDED, OPOS_EPTR_TOOBIG)
                Return Nothing
            End If
            Dim lines As New List(Of String)
            AddLine(lines, String.Format("[bitmap {0}x{1} dots]", size.Width, size.Height), Alignment)
            Done(OPOS_SUCCESS)
            Return lines
        End Function
    End Class

End Namespace
