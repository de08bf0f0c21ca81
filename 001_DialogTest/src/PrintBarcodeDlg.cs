/*
 * Runs a small dialog that opens an OPOS receipt printer when it loads and, when the button is
 * pressed, prints a labelled sample of several barcode symbologies followed by a paper cut. The
 * Load handler passes the logical device name in SendLDN to Open, then claims and enables the
 * device. Every later call goes through the same opos instance, so printing only works if all
 * three start-up steps succeeded. The print handler wraps its output in a receipt transaction so
 * the whole job is buffered and released at once. The Exit button disposes the form, which
 * disables, releases and closes the printer in that order.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DialogTest
{
	/// <summary>
	/// Summary description for PrintBarcodeDlg.
	/// </summary>
	public class PrintBarcodeDlg : System.Windows.Forms.Form
	{
		/// <summary>
		/// COM object that does all the printing; the ActiveX control field below sits on the form,
		/// but no method in this class calls it.
		/// </summary>
		private OposPOSPrinter_CCO.OPOSPOSPrinterClass opos = new OposPOSPrinter_CCO.OPOSPOSPrinterClass();

		/// <summary>
		/// Logical device name handed to Open; it must be set before the form is shown, because the
		/// Load handler reads it.
		/// </summary>
		public	string	SendLDN{get;set;}
		private AxOposPOSPrinter_CCO.AxOPOSPOSPrinter axOPOSPOSPrinter1;
		private System.Windows.Forms.Button button1;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.Button button2;

		public PrintBarcodeDlg()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Device teardown runs only on explicit disposal. It disables, releases and closes,
			// which reverses the open, claim and enable order of the Load handler.
			if( disposing )
			{
				if( components != null ) components.Dispose();

				// Close POSPrinter Device
				opos.DeviceEnabled = false;
				opos.ReleaseDevice();
				opos.Close();
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PrintBarcodeDlg));
			this.button1 = new System.Windows.Forms.Button();
			this.button2 = new System.Windows.Forms.Button();
			this.axOPOSPOSPrinter1 = new AxOposPOSPrinter_CCO.AxOPOSPOSPrinter();
			((System.ComponentModel.ISupportInitialize)(this.axOPOSPOSPrinter1)).BeginInit();
			this.SuspendLayout();
			// 
			// button1
			// 
			this.button1.Location = new System.Drawing.Point(40, 16);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(216, 40);
			this.button1.TabIndex = 1;
			this.button1.Text = "&Print Barcode";
			this.button1.Click += new System.EventHandler(this.button1_Click);
			// 
			// button2
			// 
			this.button2.Location = new System.Drawing.Point(288, 16);
			this.button2.Name = "button2";
			this.button2.Size = new System.Drawing.Size(80, 40);
			this.button2.TabIndex = 2;
			this.button2.Text = "E&xit";
			this.button2.Click += new System.EventHandler(this.button2_Click);
			// 
			// axOPOSPOSPrinter1
			// 
			this.axOPOSPOSPrinter1.Enabled = true;
			this.axOPOSPOSPrinter1.Location = new System.Drawing.Point(2, 19);
			this.axOPOSPOSPrinter1.Name = "axOPOSPOSPrinter1";
			this.axOPOSPOSPrinter1.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("axOPOSPOSPrinter1.OcxState")));
			this.axOPOSPOSPrinter1.Size = new System.Drawing.Size(25, 36);
			this.axOPOSPOSPrinter1.TabIndex = 3;
			// 
			// PrintBarcodeDlg
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 14);
			this.ClientSize = new System.Drawing.Size(394, 80);
			this.ControlBox = false;
			this.Controls.Add(this.axOPOSPOSPrinter1);
			this.Controls.Add(this.button2);
			this.Controls.Add(this.button1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Name = "PrintBarcodeDlg";
			this.Text = "Print Barcode Test";
			this.Load += new System.EventHandler(this.PrintBarcodeDlg_Load);
			((System.ComponentModel.ISupportInitialize)(this.axOPOSPOSPrinter1)).EndInit();
			this.ResumeLayout(false);

		}
		#endregion

		void PrintBarcodeDlg_Load(object sender, System.EventArgs e)
		{
			try
			{
				// On a failed Open the print button is disabled, so button1_Click cannot run
				// against a device that never opened; Exit stays enabled so the dialog can still
				// be closed.
				if(opos.Open(this.SendLDN)!=OposPOSPrinter_CCO.OPOSPOSPrinterConst.OPOS_SUCCESS)
				{
					this.button1.Enabled = false;
					MessageBox.Show("This device("+this.SendLDN+") has not been registered, or cannot use.","Open",MessageBoxButtons.OK);
					return;
				}

				// ClaimDevice waits up to 1000 ms for exclusive access; on failure the device that
				// was just opened is closed before giving up.
				if(opos.ClaimDevice(1000)!=OposPOSPrinter_CCO.OPOSPOSPrinterConst.OPOS_SUCCESS)
				{
					opos.Close();
					this.button1.Enabled = false;
					MessageBox.Show("ClaimDevice failed","Claim",MessageBoxButtons.OK);
					return;
				}
				// Output methods need the device opened, claimed and enabled, so enabling comes
				// last.
				opos.DeviceEnabled	=	true;
			}
			catch(Exception	unknownException)
			{
				// An exception thrown by the COM object during start-up also leaves the print
				// button disabled.
				this.button1.Enabled = false;
				MessageBox.Show("Start OPOS ERROR : "+unknownException.ToString(),"Exception",MessageBoxButtons.OK);
			}
		}

		/// <summary>
		/// Between the two TransactionPrint calls output is buffered rather than printed line by
		/// line, so every heading, barcode and the cut come out as one job. Each barcode is 40
		/// units high, spans opos.RecLineWidth (the full receipt line), is centered, and has its
		/// readable text printed below.
		/// </summary>
		private void button1_Click(object sender, System.EventArgs e)
		{
			// Start printing
			opos.TransactionPrint(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_TP_TRANSACTION);

			//Code39
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"Code 39 \n");
			opos.PrintBarCode(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"012378901",OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BCS_Code39,40,opos.RecLineWidth,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_CENTER,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_TEXT_BELOW);	

			//Code93
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"Code93 \n");
			opos.PrintBarCode(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"0128765",OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BCS_Code93,40,opos.RecLineWidth,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_CENTER,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_TEXT_BELOW);	

			//Interleave
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"Interleaved 2of5 \n");
			// Interleaved 2 of 5 encodes digits in pairs, so the data must hold an even number of
			// digits, here six.
			opos.PrintBarCode(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"098321",OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BCS_ITF,40,opos.RecLineWidth,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_CENTER,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_TEXT_BELOW);	

			//Code128A
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"Code 128 A-Type \n");
			// For Code 128 the leading "{A", "{B" or "{C" in the data selects the code set named
			// in the heading printed just before the call.
			opos.PrintBarCode(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"{ACODE 128",OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BCS_Code128,40,opos.RecLineWidth,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_CENTER,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_TEXT_BELOW);			

			//Code128B
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"Code 128 B-Type \n");
			opos.PrintBarCode(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"{BCode 128",OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BCS_Code128,40,opos.RecLineWidth,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_CENTER,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_TEXT_BELOW);			

			//Code128C
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"Code 128 C-Type \n");
			// Code set C packs two digits into each symbol, so the data after the prefix is an
			// even run of digits: 123456.
			opos.PrintBarCode(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"{C123456",OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BCS_Code128,40,opos.RecLineWidth,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_CENTER,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_TEXT_BELOW);			

			//Codabar
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"Codabar \n");
			opos.PrintBarCode(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"A102456A",OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BCS_Codabar,40,opos.RecLineWidth,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_CENTER,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_TEXT_BELOW);	

			//Codabar
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"Codabar \n");
			opos.PrintBarCode(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"A102456A",OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BCS_Codabar,40,opos.RecLineWidth,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_CENTER,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_TEXT_BELOW);	
	
			//PartialCut
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT, "\x001B|fP");
			// End printing
			opos.TransactionPrint(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_TP_NORMAL);

			//Error
			if(opos.ResultCode!=OposPOSPrinter_CCO.OPOSPOSPrinterConst.OPOS_SUCCESS)
			{
				// ResultCode reflects the most recent call, which is the closing TransactionPrint.
				// ClearOutput drops any output still buffered on the device.
				MessageBox.Show("POS Printer can't use","Print BarCode",MessageBoxButtons.OK);
				opos.ClearOutput();
			}
		}

		/// <summary>
		/// Disposing the form also disables, releases and closes the printer through the Dispose
		/// override.
		/// </summary>
		private void button2_Click(object sender, System.EventArgs e)
		{
			// Exit
			this.Dispose(true);
		}
	}
}
