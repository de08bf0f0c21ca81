' A Windows Forms front end drives one OPOS receipt printer through the `_printer` control object:
' Open Service opens, claims and enables it, and Close Service reverses those steps. Each print
' button wraps its output in a transaction start and end, so the printer gets it as one job or, on
' failure, has it discarded with `ClearOutput`. The device's status, error and output-complete
' events come back through `Handles` clauses on the same field. Button enabling is the only state
' kept between clicks, so the print buttons work only while the device is open.
Imports System.Text
Imports POS.Devices
Imports System.IO

Public Class Form1
    ''' <summary>
    ''' `WithEvents` lets the `Handles` clauses below subscribe as soon as the field is assigned. It
    ''' is typed as the interface and given its concrete class in `Form1_Load`.
    ''' </summary>
    Friend WithEvents _printer As OPOSPOSPrinter
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Default logical device name passed to `Open`; it must match a device registered for the
        ' OPOS service.
        txtLDN.Text = "Unit1"

        _printer = New OPOSPOSPrinterClass()

        ' Every device-dependent button starts disabled and stays so until Open Service succeeds.
        btnCloseService.Enabled = False
        btnTransaction.Enabled = False
        btnPrintBarcode.Enabled = False
        btnAsynchronous.Enabled = False
        btnPrintBitmap.Enabled = False
        btnPrintNVLogo.Enabled = False
    End Sub

    Private Sub _printer_OutputCompleteEvent(OutputID As Integer) Handles _printer.OutputCompleteEvent
        ' Raised only for output queued while `AsyncMode` is True, which only
        ' `btnAsynchronous_Click` sets; `OutputID` identifies the finished job.
        MessageBox.Show("Complete printing " & OutputID, "OutputComplete")
    End Sub

    ''' <summary>
    ''' Status 11 and 24 disable the print buttons. Any other status enables them again; Exit is
    ''' left as Open and Close Service set it.
    ''' </summary>
    Private Sub _printer_StatusUpdateEvent(Data As Integer) Handles _printer.StatusUpdateEvent
        ' Starts as enabled, so every status code except the two cases below re-enables the print
        ' buttons.
        Dim _flag As Boolean = True
        Select Case Data

            Case 11 'PNT_COVER_OPEN 0x0B	Printer cover is open
                _flag = False

            Case 24 ' PTR_SUE_REC_EMPTY           
                _flag = False
        End Select
        btnTransaction.Enabled = _flag
        btnPrintBarcode.Enabled = _flag
        btnAsynchronous.Enabled = _flag
        btnPrintBitmap.Enabled = _flag
        btnPrintNVLogo.Enabled = _flag
    End Sub

    Private Sub _printer_ErrorEvent(ResultCode As Integer, ResultCodeExtended As Integer, ErrorLocus As Integer, ByRef pErrorResponse As Integer) Handles _printer.ErrorEvent

        ' `pErrorResponse` is left unchanged, so the service keeps whatever default response it
        ' passed in.
        MessageBox.Show("Printer Error." & vbCrLf & vbCrLf & "ResultCode = " & ResultCode & vbCrLf & "ResultCodeExtended = " & ResultCodeExtended, "ErrorEvent")
    End Sub

    Private Sub btnOpenService_Click(sender As Object, e As EventArgs) Handles btnOpenService.Click
        Try
            ' The order is fixed: `Open`, then `ClaimDevice`, then `DeviceEnabled`, since each
            ' step requires the previous one. A nonzero return means failure.
            If (_printer.Open(txtLDN.Text) <> 0) Then
                MessageBox.Show("This device(" & txtLDN.Text & ") has not been registered, or cannot use.")
                Return
            End If
            ' Waits up to 1000 ms for exclusive access. On failure the device is closed again, so
            ' the next Open Service click starts from a closed state.
            If (_printer.ClaimDevice(1000) <> 0) Then

                _printer.Close()

                MessageBox.Show("ClaimDevice failed", "START", MessageBoxButtons.OK)
                Return
            End If

            _printer.DeviceEnabled = True
        Catch ex As Exception
            MessageBox.Show("Start OPOS ERROR : " & ex.ToString(), "START", MessageBoxButtons.OK)
            Return
        End Try
        ' Buttons change only on full success. Exit is locked while the device is claimed, so
        ' leaving requires Close Service first.
        btnOpenService.Enabled = False
        btnCloseService.Enabled = True
        btnTransaction.Enabled = True
        btnPrintBarcode.Enabled = True
        btnAsynchronous.Enabled = True
        btnPrintBitmap.Enabled = True
        btnPrintNVLogo.Enabled = True
        btnExit.Enabled = False
    End Sub

    Private Sub btnCloseService_Click(sender As Object, e As EventArgs) Handles btnCloseService.Click
        Try
            ' Teardown runs in reverse of opening: disable, release, close.
            _printer.DeviceEnabled = False

            ' If release fails, the device is still closed, and the buttons are set as after a close.
            If (_printer.ReleaseDevice() <> 0) Then
                _printer.Close()

                MessageBox.Show("ReleaseDevice failed", "STOP", MessageBoxButtons.OK)
            ElseIf (_printer.Close() <> 0) Then
                ' Returning here leaves the buttons as they were while the device was open, so the
                ' user can try Close Service again.
                MessageBox.Show("Close failed", "STOP", MessageBoxButtons.OK)
                Return
            End If
        Catch ex As Exception
            MessageBox.Show("Start OPOS ERROR : " & ex.ToString(), "STOP", MessageBoxButtons.OK)
        End Try


        ' Reached after a successful close, a failed release, or an exception, so in those cases
        ' the form always returns to its closed-state buttons.
        btnOpenService.Enabled = True
        btnCloseService.Enabled = False
        btnTransaction.Enabled = False
        btnPrintBarcode.Enabled = False
        btnAsynchronous.Enabled = False
        btnPrintBitmap.Enabled = False
        btnPrintNVLogo.Enabled = False
        btnExit.Enabled = True
    End Sub

    Private Sub btnTransaction_Click(sender As Object, e As EventArgs) Handles btnTransaction.Click
        Dim dateText As String
        Dim escSeq As String
        Dim strRightAlign As String
        Dim strCenterAlign As String
        Dim strDateTime As String
        escSeq = Chr(&H1B)
        ' Assigning a `Date` to a `String` converts it with the current culture's date and time
        ' format.
        dateText = System.DateTime.Now

        strRightAlign = escSeq & "|rA" & "TEL (123)-456-7890" & vbLf & vbLf & vbLf
        strCenterAlign = escSeq & "|cA" & "Thank you for coming to our shop!" & vbLf
        strDateTime = escSeq & "|cA" & dateText & vbCrLf & vbCrLf

        ' Everything printed until the matching end call is buffered as one transaction for the
        ' receipt station.
        _printer.TransactionPrint(2, 11)

        _printer.PrintNormal(2, strRightAlign)
        _printer.PrintNormal(2, strCenterAlign)
        _printer.PrintNormal(2, strDateTime)

        _printer.PrintNormal(2, "Chicken                             $10.00" & vbCrLf)
        _printer.PrintNormal(2, "Hamburger                           $20.00" & vbCrLf)
        _printer.PrintNormal(2, "Pizza                               $30.00" & vbCrLf)
        _printer.PrintNormal(2, "Lemons                              $40.00" & vbCrLf)
        _printer.PrintNormal(2, "Drink                               $50.00" & vbCrLf & vbCrLf)

        ' These amounts are fixed text, not computed: 10+20+30+40+50 = 150.00, 5% of 150.00 =
        ' 7.50, 150.00+7.50 = 157.50, and 200.00−157.50 = 42.50.
        _printer.PrintNormal(2, "Excluded tax                       $150.00" & vbCrLf)
        _printer.PrintNormal(2, escSeq & "|uC" & "Tax(5%)                              $7.50" & vbCrLf)
        _printer.PrintNormal(2, escSeq & "|bC" & escSeq & "|2C" & "Total         $157.50" & vbCrLf & vbCrLf)
        _printer.PrintNormal(2, "Payment                            $200.00" & vbCrLf)
        _printer.PrintNormal(2, "Change                              $42.50" & vbCrLf & vbCrLf)
        _printer.PrintNormal(2, escSeq & "|fP")

        '########################################
        '     4. Print Transaction End
        '########################################
        _printer.TransactionPrint(2, 12)
        ' Checked only after the transaction end, so the result reflects the whole buffered job.
        ' `ClearOutput` then discards the unprinted output.
        If _printer.ResultCode <> 0 Then
            MessageBox.Show("POS Printer can't use", "Transaction Print", MessageBoxButtons.OK)

            _printer.ClearOutput()
            Return
        End If

    End Sub

    Private Sub btnPrintBarcode_Click(sender As Object, e As EventArgs) Handles btnPrintBarcode.Click
        '########################################
        '          1. Print Transaction Start 
        '########################################
        _printer.TransactionPrint(2, 11)

        '########################################
        '          2. Print Transaction Body Data
        '########################################
        _printer.PrintNormal(2, "Code 39 " & vbLf)
        ' Each barcode follows its printed label and is sized to the receipt's full
        ' `RecLineWidth`. The same trailing arguments are used for every symbology.
        _printer.PrintBarCode(2, "012378901", 108, 40, _printer.RecLineWidth, -2, -13)

        _printer.PrintNormal(2, "Code93 " & vbLf)
        _printer.PrintBarCode(2, "0128765", 109, 40, _printer.RecLineWidth, -2, -13)

        _printer.PrintNormal(2, "Interleaved 2of5 " & vbLf)
        _printer.PrintBarCode(2, "098321", 106, 40, _printer.RecLineWidth, -2, -13)

        _printer.PrintNormal(2, "Code 128 A-Type " & vbLf)
        _printer.PrintBarCode(2, "{ACODE 128", 110, 40, _printer.RecLineWidth, -2, -13)

        _printer.PrintNormal(2, "Code 128 B-Type " & vbLf)
        _printer.PrintBarCode(2, "{BCode 128", 110, 40, _printer.RecLineWidth, -2, -13)

        _printer.PrintNormal(2, "Code 128 C-Type " & vbLf)
        _printer.PrintBarCode(2, "{C123456", 110, 40, _printer.RecLineWidth, -2, -13)

        _printer.PrintNormal(2, "Codabar " & vbLf)
        _printer.PrintBarCode(2, "A102456A", 107, 40, _printer.RecLineWidth, -2, -13)

        ' The Codabar label and barcode are printed twice, with identical data.
        _printer.PrintNormal(2, "Codabar " & vbLf)
        _printer.PrintBarCode(2, "A102456A", 107, 40, _printer.RecLineWidth, -2, -13)

        ' The paper-cut escape sequence ends the buffered body, before the transaction end sends
        ' it.
        _printer.PrintNormal(2, Chr(&H1B) & "|fP")

        '########################################
        '          3. Print Transaction End
        '########################################
        _printer.TransactionPrint(2, 12)
        If _printer.ResultCode <> 0 Then
            MessageBox.Show("POS Printer can't use", "Print BarCode", MessageBoxButtons.OK)

            _printer.ClearOutput()
            Return
        End If
    End Sub


    Private Sub btnAsynchronous_Click(sender As Object, e As EventArgs) Handles btnAsynchronous.Click
        Dim dateText As String
        Dim escSeq As String
        Dim strBitmap As String
        Dim strRightAlign As String
        Dim strCenterAlign As String
        Dim strDateTime As String
        escSeq = Chr(&H1B)
        dateText = System.DateTime.Now

        ' Prints whatever bitmap is stored as number 1. In this form only `btnPrintBitmap_Click`
        ' stores one, through `SetBitmap`.
        strBitmap = escSeq & "|1B" & vbLf & vbLf
        strRightAlign = escSeq & "|rA" & "TEL (123)-456-7890" & vbLf & vbLf & vbLf
        strCenterAlign = escSeq & "|cA" & "Thank you for coming to our shop!" & vbLf
        strDateTime = escSeq & "|cA" & dateText & vbCrLf & vbCrLf

        ' Set before the transaction starts, so the whole job is queued, and completion is
        ' reported through `_printer_OutputCompleteEvent` rather than by waiting.
        _printer.AsyncMode = True
        _printer.TransactionPrint(2, 11)

        _printer.PrintNormal(2, strBitmap)
        _printer.PrintNormal(2, strRightAlign)
        _printer.PrintNormal(2, strCenterAlign)
        _printer.PrintNormal(2, strDateTime)

        _printer.PrintNormal(2, "Chicken                             $10.00" & vbCrLf)
        _printer.PrintNormal(2, "Hamburger                           $20.00" & vbCrLf)
        _printer.PrintNormal(2, "Pizza                               $30.00" & vbCrLf)
        _printer.PrintNormal(2, "Lemons                              $40.00" & vbCrLf)
        _printer.PrintNormal(2, "Drink                               $50.00" & vbCrLf & vbCrLf)

        _printer.PrintNormal(2, "Excluded tax                       $150.00" & vbCrLf)
        _printer.PrintNormal(2, escSeq & "|uC" & "Tax(5%)                              $7.50" & vbCrLf)
        _printer.PrintNormal(2, escSeq & "|bC" & escSeq & "|2C" & "Total         $157.50" & vbCrLf & vbCrLf)
        _printer.PrintNormal(2, "Payment                            $200.00" & vbCrLf)
        _printer.PrintNormal(2, "Change                              $42.50" & vbCrLf & vbCrLf)
        _printer.PrintBarCode(2, "012345678901", 108, 40, _printer.RecLineWidth, -2, -13)
        _printer.PrintNormal(2, escSeq & "|fP")

        '########################################
        '     4. Print Transaction End
        '########################################
        _printer.TransactionPrint(2, 12)
        ' `AsyncMode` is switched off again, so the other buttons keep printing synchronously.
        _printer.AsyncMode = False
        If _printer.ResultCode <> 0 Then
            MessageBox.Show("POS Printer can't use", "Asynchronous Print", MessageBoxButtons.OK)

            _printer.ClearOutput()
            Return
        End If
    End Sub

    Private Function ShowFileOpenDialog() As String
        Dim dlg As OpenFileDialog = New OpenFileDialog()
            dlg.Title = "Select Image file to print"
        ' The dialog opens in the current directory with "Logo" already filled in.
        dlg.FileName = "Logo"
        dlg.Filter = "Image files (*.jpg, *.png, *.gif, *.bmp, *.pcx, *.tiff, *.tif) | *.jpg; *.png; *.gif; *.bmp; *.pcx; *.tiff; *.tif; | " &
                         "all files (*.*) | *.*"
        dlg.InitialDirectory = Directory.GetCurrentDirectory

            Dim dlgResult As DialogResult = dlg.ShowDialog()
            If dlgResult = System.Windows.Forms.DialogResult.OK Then
                Return dlg.FileName
            End If

            ' An empty string signals cancel; the caller tests its `Length` for 0.
            Return ""
    End Function

    Private Sub btnPrintBitmap_Click(sender As Object, e As EventArgs) Handles btnPrintBitmap.Click
        
        
        Dim filename As String = String.Empty
        Dim escSeq As String
        Dim strBitmap As String = String.Empty

            escSeq = Chr(&H1B)
            strBitmap = escSeq & "|1B" & vbCrLf
            filename = ShowFileOpenDialog()
            ' Returns before any printer call, so cancelling leaves the printer untouched.
            If filename.Length = 0 Then
                Return
            End If

            '#################################################
            '          Set bitmap
            '#################################################
            Try

                ' Set before the bitmap calls, so all three bitmap methods below print at letter
                ' quality.
                _printer.RecLetterQuality = True
                ' Stores the file as bitmap 1 for the receipt station, which the `|1B` escape in
                ' `strBitmap` then prints. The other methods print the same image directly.
                _printer.SetBitmap(1, 2, filename, -11, -2)
                _printer.TransactionPrint(2, 11)
                _printer.PrintNormal(2, "SetBitmap Method" & vbCrLf)
                _printer.PrintNormal(2, strBitmap)
                _printer.PrintNormal(2, escSeq & "|fP")

                _printer.PrintNormal(2, "PrintBitmap Method" & vbCrLf)
                _printer.PrintBitmap(2, filename, -11, -2)
                _printer.PrintNormal(2, escSeq & "|fP")

            '#################################################
            '          Print bitmap
            '#################################################
            Dim bmpStream As MemoryStream = New MemoryStream()
            ' Whatever the file's own format, the bytes are a BMP, as type 1 below declares.
            Dim logoImage As Drawing.Image = Drawing.Image.FromFile(filename)
            ' Any format that `System.Drawing` can load is re-encoded as BMP in memory. A file it
            ' cannot read throws, and the `Catch` discards the whole transaction.
            logoImage.Save(bmpStream, Drawing.Imaging.ImageFormat.Bmp)
            logoImage.Dispose()
            ' The loop turns each byte into exactly three decimal digits: 7 becomes "007" and 255
            ' stays "255". A 1,000-byte BMP therefore yields a 3,000-character string.
            Dim imageBytes As Byte() = bmpStream.ToArray()
            Dim sb As StringBuilder = New StringBuilder()

            For i As Integer = 0 To imageBytes.Length - 1
                sb.AppendFormat("{0:D3}", imageBytes(i))
            Next

            _printer.PrintNormal(2, "PrintMemoryBitmap Method" & vbLf & vbLf)
            ' The conversion setting is changed only around the `PrintMemoryBitmap` call. It is
            ' set back to 0 before the next `PrintNormal`, so ordinary text is not affected.
            _printer.BinaryConversion = 2
            ' A failure here only shows a message. The transaction still continues and ends
            ' normally.
            If _printer.PrintMemoryBitmap(2, sb.ToString, 1, -11, -2) <> 0 Then
                MessageBox.Show("Failed to use PrintMemoryBitmap method", "ERROR", MessageBoxButtons.OK)
            End If
            _printer.BinaryConversion = 0
            _printer.PrintNormal(2, escSeq & "|fP")

            ' One transaction spans all three bitmap demonstrations, so they print together or are
            ' all cleared together.
            _printer.TransactionPrint(2, 12)
            Catch ex As Exception
                MessageBox.Show("POS Printer can't use", "SetBitmap Print", MessageBoxButtons.OK)

            ' Runs for an exception from any call in the `Try`, discarding everything buffered
            ' since the transaction began.
            _printer.ClearOutput()
        End Try

    End Sub

    Private Sub btnPrintNVLogo_Click(sender As Object, e As EventArgs) Handles btnPrintNVLogo.Click
        Dim escSeq As String
        Dim fs As String
        Dim printNVLogo As String
        Dim nLogoNumber As String
        Dim nMode As String

        escSeq = Chr(&H1B)
        fs = Chr(&H1C)
        printNVLogo = "p"
        nLogoNumber = Chr(1)
        nMode = "0"

        Try
            _printer.TransactionPrint(2, 11)

            ' The four characters are sent as one `PrintNormal` data string ahead of the text, so
            ' the logo request is part of the same transaction.
            _printer.PrintNormal(2, fs & printNVLogo & nLogoNumber & nMode & vbCrLf)

            _printer.PrintNormal(2, escSeq & "|rA" & "TEL (123)-456-7890" & vbLf & vbLf & vbLf)

            _printer.PrintNormal(2, escSeq & "|cA" & "Thank you for coming to our shop!" & vbCrLf)
            _printer.PrintNormal(2, escSeq & "|fP")

            ' Without a paper cut after the end call, the cut at the `|fP` escape is the last
            ' output in this job.
            _printer.TransactionPrint(2, 12)
        Catch ex As Exception
            MessageBox.Show("POS Printer can't use", "NV Logo Print", MessageBoxButtons.OK)

            _printer.ClearOutput()
        End Try
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        ' Reachable only while the device is closed, because Open Service disables this button.
        Application.Exit()
    End Sub
End Class
