<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnPrintNVLogo = New System.Windows.Forms.Button()
        Me.btnPrintBitmap = New System.Windows.Forms.Button()
        Me.btnAsynchronous = New System.Windows.Forms.Button()
        Me.btnPrintBarcode = New System.Windows.Forms.Button()
        Me.btnTransaction = New System.Windows.Forms.Button()
        Me.btnCloseService = New System.Windows.Forms.Button()
        Me.btnOpenService = New System.Windows.Forms.Button()
        Me.txtLDN = New System.Windows.Forms.TextBox()
        Me.label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(26, 371)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(286, 41)
        Me.btnExit.TabIndex = 19
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnPrintNVLogo
        '
        Me.btnPrintNVLogo.Location = New System.Drawing.Point(26, 311)
        Me.btnPrintNVLogo.Name = "btnPrintNVLogo"
        Me.btnPrintNVLogo.Size = New System.Drawing.Size(286, 41)
        Me.btnPrintNVLogo.TabIndex = 18
        Me.btnPrintNVLogo.Text = "Print NV Logo"
        Me.btnPrintNVLogo.UseVisualStyleBackColor = True
        '
        'btnPrintBitmap
        '
        Me.btnPrintBitmap.Location = New System.Drawing.Point(26, 263)
        Me.btnPrintBitmap.Name = "btnPrintBitmap"
        Me.btnPrintBitmap.Size = New System.Drawing.Size(286, 41)
        Me.btnPrintBitmap.TabIndex = 17
        Me.btnPrintBitmap.Text = "Print Bitmap"
        Me.btnPrintBitmap.UseVisualStyleBackColor = True
        '
        'btnAsynchronous
        '
        Me.btnAsynchronous.Location = New System.Drawing.Point(26, 215)
        Me.btnAsynchronous.Name = "btnAsynchronous"
        Me.btnAsynchronous.Size = New System.Drawing.Size(286, 41)
        Me.btnAsynchronous.TabIndex = 16
        Me.btnAsynchronous.Text = "Asynchronouus Print"
        Me.btnAsynchronous.UseVisualStyleBackColor = True
        '
        'btnPrintBarcode
        '
        Me.btnPrintBarcode.Location = New System.Drawing.Point(26, 166)
        Me.btnPrintBarcode.Name = "btnPrintBarcode"
        Me.btnPrintBarcode.Size = New System.Drawing.Size(286, 41)
        Me.btnPrintBarcode.TabIndex = 15
        Me.btnPrintBarcode.Text = "Print Barcode"
        Me.btnPrintBarcode.UseVisualStyleBackColor = True
        '
        'btnTransaction
        '
        Me.btnTransaction.Location = New System.Drawing.Point(26, 117)
        Me.btnTransaction.Name = "btnTransaction"
        Me.btnTransaction.Size = New System.Drawing.Size(286, 41)
        Me.btnTransaction.TabIndex = 14
        Me.btnTransaction.Text = "Transaction Print"
        Me.btnTransaction.UseVisualStyleBackColor = True
        '
        'btnCloseService
        '
        Me.btnCloseService.Location = New System.Drawing.Point(182, 62)
        Me.btnCloseService.Name = "btnCloseService"
        Me.btnCloseService.Size = New System.Drawing.Size(129, 37)
        Me.btnCloseService.TabIndex = 13
        Me.btnCloseService.Text = "Close Service"
        Me.btnCloseService.UseVisualStyleBackColor = True
        '
        'btnOpenService
        '
        Me.btnOpenService.Location = New System.Drawing.Point(26, 62)
        Me.btnOpenService.Name = "btnOpenService"
        Me.btnOpenService.Size = New System.Drawing.Size(129, 37)
        Me.btnOpenService.TabIndex = 12
        Me.btnOpenService.Text = "Open Service"
        Me.btnOpenService.UseVisualStyleBackColor = True
        '
        'txtLDN
        '
        Me.txtLDN.Location = New System.Drawing.Point(212, 21)
        Me.txtLDN.Name = "txtLDN"
        Me.txtLDN.Size = New System.Drawing.Size(99, 21)
        Me.txtLDN.TabIndex = 11
        Me.txtLDN.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(24, 26)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(184, 12)
        Me.label1.TabIndex = 10
        Me.label1.Text = "LDN ( Logical Device Name ) : "
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(338, 432)

        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnPrintNVLogo)
        Me.Controls.Add(Me.btnPrintBitmap)
        Me.Controls.Add(Me.btnAsynchronous)
        Me.Controls.Add(Me.btnPrintBarcode)
        Me.Controls.Add(Me.btnTransaction)
        Me.Controls.Add(Me.btnCloseService)
        Me.Controls.Add(Me.btnOpenService)
        Me.Controls.Add(Me.txtLDN)
        Me.Controls.Add(Me.label1)
        Me.Name = "Form1"
        Me.Text = "OPOS POS Device VB Sample"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private WithEvents btnExit As Button
    Private WithEvents btnPrintNVLogo As Button
    Private WithEvents btnPrintBitmap As Button
    Private WithEvents btnAsynchronous As Button
    Private WithEvents btnPrintBarcode As Button
    Private WithEvents btnTransaction As Button
    Private WithEvents btnCloseService As Button
    Private WithEvents btnOpenService As Button
    Private WithEvents txtLDN As TextBox
    Private WithEvents label1 As Label
End Class
