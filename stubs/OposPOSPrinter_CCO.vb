' Stand-in for the OPOS POS printer's control object, service object and the printer itself:
' the names the C# dialogs use. The work is done by POS.Devices.OPOSPOSPrinterClass in
' OPOSPOSPrinter.vb; see README.md.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace OposPOSPrinter_CCO

    Public Class OPOSPOSPrinterClass
        Inherits POS.Devices.OPOSPOSPrinterClass
    End Class

    ''' <summary>The OPOS values of the constants that the samples and the stand-in name.</summary>
    Public Class OPOSPOSPrinterConst
        Public Const OPOS_SUCCESS As Integer = 0
        Public Const OPOS_E_CLOSED As Integer = 101
        Public Const OPOS_E_CLAIMED As Integer = 102
        Public Const OPOS_E_NOTCLAIMED As Integer = 103
        Public Const OPOS_E_DISABLED As Integer = 105
        Public Const OPOS_E_ILLEGAL As Integer = 106
        Public Const OPOS_E_NOEXIST As Integer = 109
        Public Const OPOS_E_EXTENDED As Integer = 114
        Public Const OPOS_EPTR_COVER_OPEN As Integer = 201
        Public Const OPOS_EPTR_TOOBIG As Integer = 206
        Public Const OPOS_EPTR_BADFORMAT As Integer = 207
        Public Const OPOS_EL_OUTPUT As Integer = 1
        Public Const OPOS_ER_CLEAR As Integer = 12
        Public Const OPOS_BC_NONE As Integer = 0
        Public Const OPOS_BC_DECIMAL As Integer = 2
        Public Const PTR_S_RECEIPT As Integer = 2
        Public Const PTR_TP_TRANSACTION As Integer = 11
        Public Const PTR_TP_NORMAL As Integer = 12
        Public Const PTR_BCS_ITF As Integer = 106
        Public Const PTR_BCS_Codabar As Integer = 107
        Public Const PTR_BCS_Code39 As Integer = 108
        Public Const PTR_BCS_Code93 As Integer = 109
        Public Const PTR_BCS_Code128 As Integer = 110
        Public Const PTR_BC_CENTER As Integer = -2
        Public Const PTR_BC_RIGHT As Integer = -3
        Public Const PTR_BC_TEXT_BELOW As Integer = -13
        Public Const PTR_BM_ASIS As Integer = -11
        Public Const PTR_BMT_BMP As Integer = 1
        Public Const PTR_SUE_COVER_OPEN As Integer = 11
        Public Const PTR_SUE_COVER_OK As Integer = 12
    End Class

End Namespace

Namespace AxOposPOSPrinter_CCO

    ''' <summary>
    ''' The printer's ActiveX control on the dialogs. It keeps no OCX state, and is a plain Control
    ''' because Mono's AxHost can't create its handle.
    ''' </summary>
    Public Class AxOPOSPOSPrinter
        Inherits Control
        Implements ISupportInitialize

        Public Property OcxState As AxHost.State

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
