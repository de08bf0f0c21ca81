Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Form1Tests
    ''' <summary>
    ''' These five buttons, together with btnCloseService, are checked as the set that is on only
    ''' while the service is open.
    ''' </summary>
    Private Shared ReadOnly PrintButtons As String() = {"btnTransaction", "btnPrintBarcode", "btnAsynchronous", "btnPrintBitmap", "btnPrintNVLogo"}
    ''' <summary>
    ''' 38 dashes followed by " cut" fill the stub's 42-character line, which is the line it writes
    ''' for ESC|fP.
    ''' </summary>
    Private Shared ReadOnly Cut As String = New String("-"c, 38) & " cut" & vbLf

    Private Shared Function Count(receipt As String, text As String) As Integer
        ' Counts lines rather than occurrences, so a line that holds the text twice counts once.
        Return receipt.Split(ControlChars.Lf).Count(Function(line) line.Contains(text))
    End Function

    <Fact>
    Public Sub OpenServiceTurnsThePrintButtonsOnAndExitOff()
        Using bench As New Bench()
            bench.Click("btnOpenService")

            Assert.All(PrintButtons.Concat({"btnCloseService"}), Sub(button) Assert.True(bench.IsEnabled(button)))
            Assert.False(bench.IsEnabled("btnOpenService"))
            Assert.False(bench.IsEnabled("btnExit"))
            Assert.Empty(bench.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub OpenServiceSaysSoWhenTheNameIsNotRegistered()
        Using bench As New Bench()
            ' No folder named Unit9 exists under the bench's root, so the stub's Open fails and
            ' Form1 reports the name as not registered.
            bench.Form.Controls("txtLDN").Text = "Unit9"
            bench.Click("btnOpenService")

            Assert.Equal({"This device(Unit9) has not been registered, or cannot use."}, bench.Messages)
            Assert.All(PrintButtons.Concat({"btnCloseService"}), Sub(button) Assert.False(bench.IsEnabled(button)))
            Assert.True(bench.IsEnabled("btnOpenService"))
            Assert.True(bench.IsEnabled("btnExit"))
        End Using
    End Sub

    <Fact>
    Public Sub CloseServiceClosesTheDeviceSoThatItOpensAgain()
        Using bench As New Bench()
            ' The clicks run in order, so this opens and then closes the service.
            bench.Click("btnOpenService", "btnCloseService")

            Assert.All(PrintButtons.Concat({"btnCloseService"}), Sub(button) Assert.False(bench.IsEnabled(button)))
            Assert.True(bench.IsEnabled("btnOpenService"))
            Assert.True(bench.IsEnabled("btnExit"))
            ' A second open followed by a print only succeeds if the close released the device, so
            ' it can be claimed again.
            bench.Click("btnOpenService", "btnTransaction")
            Assert.Empty(bench.Messages)
            Assert.Equal(1, Count(bench.Receipt, "Chicken"))
        End Using
    End Sub

    <Fact>
    Public Sub TransactionPrintPrintsTheReceipt()
        Using bench As New Bench()
            bench.Click("btnOpenService", "btnTransaction")

            Dim receipt As String = bench.Receipt
            ' PadLeft(42) right-aligns the line to the stub's 42-character width.
            Assert.StartsWith("TEL (123)-456-7890".PadLeft(42) & vbLf, receipt)
            Assert.Contains("Chicken                             $10.00" & vbLf & "Hamburger", receipt)
            Assert.Contains(vbLf & "Total         $157.50" & vbLf, receipt)
            ' The receipt ends with a blank line and then the cut line.
            Assert.EndsWith("Change                              $42.50" & vbLf & vbLf & Cut, receipt)
        End Using
    End Sub

    <Fact>
    Public Sub PrintBarcodePrintsEveryBarcode()
        Using bench As New Bench()
            bench.Click("btnOpenService", "btnPrintBarcode")

            Dim receipt As String = bench.Receipt
            For Each barcode As String In {"Code 39 barcode 012378901", "Code 93 barcode 0128765", "Interleaved 2 of 5 barcode 098321",
                                           "Code 128 barcode {ACODE 128", "Code 128 barcode {BCode 128", "Code 128 barcode {C123456"}
                Assert.Equal(1, Count(receipt, barcode))
            Next
            ' The Codabar barcode is expected on two lines, unlike the others, which each appear
            ' once.
            Assert.Equal(2, Count(receipt, "Codabar barcode A102456A"))
            Assert.EndsWith(Cut, receipt)
        End Using
    End Sub

    <Fact>
    Public Sub AsynchronousPrintPrintsAfterTheClickAndSaysWhenItIsComplete()
        Using bench As New Bench()
            bench.Click("btnOpenService", "btnAsynchronous")
            ' Right after the click nothing is printed, because in AsyncMode the stub only posts
            ' the output; Pump runs it.
            Assert.Equal("", bench.Receipt)

            bench.Pump()
            Assert.Contains("Chicken                             $10.00", bench.Receipt)
            Assert.EndsWith("[Code 39 barcode 012345678901]" & vbLf & "012345678901".PadLeft(27) & vbLf & Cut, bench.Receipt)
            ' The 1 is the OutputCompleteEvent id, which counts this device's asynchronous outputs
            ' starting from 1.
            Assert.Equal({"Complete printing 1"}, bench.Messages)

            bench.Click("btnTransaction")
            ' A count of two shows the transaction button printed again after the asynchronous
            ' output had finished.
            Assert.Equal(2, Count(bench.Receipt, "Chicken"))
        End Using
    End Sub

    <Theory>
    <InlineData("logo.bmp")>
    <InlineData("logo.png")>
    Public Sub PrintBitmapPrintsTheChosenBitmapThreeWays(name As String)
        Using bench As New Bench()
            ' Creates a 120 by 40 dot image; the timer types this path into the file dialog.
            bench.FileToChoose = bench.Bitmap(120, name)
            bench.Click("btnOpenService", "btnPrintBitmap")

            Dim receipt As String = bench.Receipt
            Assert.Equal({"SetBitmap Method", "PrintBitmap Method", "PrintMemoryBitmap Method"},
                         receipt.Split(ControlChars.Lf).Where(Function(line) line.EndsWith(" Method")))
            ' 120 dots is within the stub's RecLineWidth of 512, so all three methods print the
            ' image at its own size.
            Assert.Equal(3, Count(receipt, "[bitmap 120x40 dots]"))
            Assert.Equal(3, Count(receipt, " cut"))
            Assert.Empty(bench.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub PrintBitmapPrintsNothingWhenTheFileDialogIsCancelled()
        Using bench As New Bench()
            ' FileToChoose is left Nothing, so the bench cancels the file dialog and nothing may
            ' print.
            bench.Click("btnOpenService", "btnPrintBitmap")

            Assert.Equal("", bench.Receipt)
            Assert.Empty(bench.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub PrintNVLogoSendsTheLogoCommandAndTheShopLines()
        Using bench As New Bench()
            bench.Click("btnOpenService", "btnPrintNVLogo")

            ' The stub shows control characters below space as two hex digits in angle brackets,
            ' so the logo command appears in this escaped form.
            Assert.StartsWith("<1C>p<01>0" & vbLf & "TEL (123)-456-7890".PadLeft(42) & vbLf, bench.Receipt)
            Assert.EndsWith("Thank you for coming to our shop!" & vbLf & Cut, bench.Receipt)
        End Using
    End Sub

    <Fact>
    Public Sub ExitClosesTheForm()
        Using bench As New Bench()
            bench.Click("btnExit")
            ' Pumping lets the form finish closing before Visible is checked.
            bench.Pump()

            Assert.False(bench.Form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub TheOpenCoverTurnsThePrintButtonsOffWhileExitStaysOff()
        Using bench As New Bench()
            Dim cover As String = Path.Combine(bench.Folder, "cover-open")
            bench.Click("btnOpenService")
            ' The file is written after the open, so the cover is seen open only by the next
            ' print, which fails and posts a cover-open status event that Pump delivers.
            File.WriteAllText(cover, "")
            bench.Click("btnTransaction")
            bench.Pump()

            Assert.Equal({"POS Printer can't use"}, bench.Messages)
            Assert.Equal("", bench.Receipt)
            ' After the cover-open status, all the print buttons are expected off.
            Assert.All(PrintButtons, Sub(button) Assert.False(bench.IsEnabled(button)))

            File.Delete(cover)
            ' With the file gone, enabling the device again looks at the cover and posts the
            ' cover-closed status.
            bench.Click("btnCloseService", "btnOpenService")
            bench.Pump()
            ' btnExit stays off because the service is open again.
            Assert.False(bench.IsEnabled("btnExit"))
            bench.Click("btnTransaction")
            Assert.Equal(1, Count(bench.Receipt, "Chicken"))
        End Using
    End Sub

    <Fact>
    Public Sub AsynchronousOutputThatFailsShowsTheErrorEvent()
        Using bench As New Bench()
            bench.Click("btnOpenService")
            File.WriteAllText(Path.Combine(bench.Folder, "cover-open"), "")
            bench.Click("btnAsynchronous")
            bench.Pump()

            ' 114 and 201 are the stub's OPOS_E_EXTENDED and OPOS_EPTR_COVER_OPEN, which Print
            ' sets when the cover is open and PrintPending passes to ErrorEvent.
            Assert.Equal({"Printer Error." & vbCrLf & vbCrLf & "ResultCode = 114" & vbCrLf & "ResultCodeExtended = 201"}, bench.Messages)
            ' Failed output writes nothing, so the receipt stays empty.
            Assert.Equal("", bench.Receipt)
        End Using
    End Sub
End Class
