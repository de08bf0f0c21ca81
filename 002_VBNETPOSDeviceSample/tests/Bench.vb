Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Threading

''' <summary>
''' A person at Form1: a registered device of the test's own, Form1 shown as the program starts
''' it, and the modal message boxes and file dialogs answered from a WinForms timer as they open
''' (under Mono both are forms in Application.OpenForms).
''' </summary>
Friend NotInheritable Class Bench
    Implements IDisposable

    ''' <summary>
    ''' Each logical device the printer stub can open is a folder under the root; only this name has
    ''' one, so any other name fails to open.
    ''' </summary>
    Public Const Device As String = "Unit1"
    ''' <summary>
    ''' Holds the text of each message box that Answer closed, in the order the boxes were found
    ''' open.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>The file chosen in a file dialog; Nothing cancels it.</summary>
    Public FileToChoose As String
    Public ReadOnly Form As Form1
    ''' <summary>
    ''' Random folder under the temp path that holds the device folder, its receipt.txt and the test
    ''' bitmaps; Dispose deletes it with everything in it.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly _timer As New System.Windows.Forms.Timer With {.Interval = 50}
    ''' <summary>
    ''' HashSet.Add returns False for a form it already holds, so the Where in Answer passes each
    ''' open form once, even while a click is still closing it.
    ''' </summary>
    Private ReadOnly _answered As New HashSet(Of Form)

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' The printer stub's Open reads this variable when Form1 opens the service, so Unit1
        ' counts as registered and a name such as Unit9 does not.
        Environment.SetEnvironmentVariable("OPOS_DEVICES", _root)
        ' The stub captures SynchronizationContext.Current in Open and posts its events there, so
        ' they run on this thread only when its messages are processed, as in Pump.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ' Timer ticks are also processed inside the loop of a modal dialog, so Answer can close a
        ' box or dialog that is holding up a Click.
        AddHandler _timer.Tick, Sub() Answer()
        _timer.Start()
        Form = New Form1()
        Form.Show()
    End Sub

    Public ReadOnly Property Folder As String
        Get
            Return Path.Combine(_root, Device)
        End Get
    End Property

    Public ReadOnly Property Receipt As String
        Get
            Dim file As String = Path.Combine(Folder, "receipt.txt")
            ' Gives an empty string until something has been printed, so tests can compare against
            ' "" before the file exists.
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
        End Get
    End Property

    Public Sub Click(ParamArray buttons As String())
        For Each button As String In buttons
            ' PerformClick runs the button's handler before returning, so the buttons take effect
            ' in the order given, including any dialog the timer answers.
            DirectCast(Form.Controls(button), Button).PerformClick()
        Next
    End Sub

    Public Function IsEnabled(button As String) As Boolean
        Return Form.Controls(button).Enabled
    End Function

    ''' <summary>Processes the form's messages, and with them the printer's events.</summary>
    Public Sub Pump()
        ' Twenty rounds of about 10 ms each run posted printer events and timer ticks; no round
        ' waits for any particular event.
        For i As Integer = 1 To 20
            Application.DoEvents()
            Thread.Sleep(10)
        Next
    End Sub

    Public Function Bitmap(width As Integer, name As String) As String
        Dim file As String = Path.Combine(_root, name)
        Using image As New Bitmap(width, 40)
            ' The file name decides the format: a name ending in .png is saved as PNG and any
            ' other as BMP.
            image.Save(file, If(name.EndsWith(".png"), ImageFormat.Png, ImageFormat.Bmp))
        End Using
        Return file
    End Function

    Private Sub Answer()
        ' ToArray takes a snapshot first, because pressing a button closes the form and changes
        ' OpenForms during the loop.
        For Each opened As Form In Application.OpenForms.Cast(Of Form)().Where(AddressOf _answered.Add).ToArray()
            ' A form with a private instance field named msgbox_text is treated as a message box,
            ' and that field supplies the recorded text.
            Dim text As FieldInfo = opened.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim controls As List(Of Control) = All(opened).ToList()
            If text IsNot Nothing Then
                Messages.Add(CStr(text.GetValue(opened)))
                Press(controls, "OK")
            ElseIf opened.GetType().Name = "DialogForm" Then
                ' The file name box is found by its starting text "Logo" and overwritten, so that
                ' Open returns the chosen path.
                If FileToChoose IsNot Nothing Then controls.OfType(Of ComboBox)().First(Function(c) c.Text = "Logo").Text = FileToChoose
                Press(controls, If(FileToChoose IsNot Nothing, "Open", "Cancel"))
            End If
        Next
    End Sub

    Private Shared Sub Press(controls As List(Of Control), text As String)
        ' First throws when no button has this text.
        controls.OfType(Of Button)().First(Function(b) b.Text = text).PerformClick()
    End Sub

    Private Shared Function All(parent As Control) As IEnumerable(Of Control)
        ' Walks the tree depth-first: each child comes just before its own descendants.
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(All(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
        Form.Dispose()
        ' Recursive delete, which also removes receipt.txt, cover-open and the bitmaps.
        Directory.Delete(_root, True)
    End Sub
End Class
