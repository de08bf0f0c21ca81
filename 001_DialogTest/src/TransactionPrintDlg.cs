/*
 * Opens an OPOS receipt printer when the dialog loads and, on a button press, prints a sample
 * sales receipt inside one receipt transaction. The receipt has a right-aligned phone line, a
 * centered greeting and timestamp, fixed item, tax and total lines, a Code 39 barcode and a paper
 * cut. Start-up runs open, claim and enable on the shared opos instance, and any failure disables
 * the print button. Exit disposes the form, which disables, releases and closes the printer.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DialogTest
{
	/// <summary>
	/// Summary description for TransactionPrintDlg.
	/// </summary>
	public class TransactionPrintDlg : System.Windows.Forms.Form
	{
		private OposPOSPrinter_CCO.OPOSPOSPrinterClass opos = new OposPOSPrinter_CCO.OPOSPOSPrinterClass();

		/// <summary>
		/// Logical device name read by the Load handler, so it must be set before the form is
		/// shown.
		/// </summary>
		public	string	SendLDN{get;set;}
		private AxOposPOSPrinter_CCO.AxOPOSPOSPrinter axOPOSPOSPrinter1;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.Button button1;
		private System.Windows.Forms.Button button2;

		public TransactionPrintDlg()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Device teardown runs only on explicit disposal, reversing the open, claim and enable
			// order used at load.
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(TransactionPrintDlg));
			this.button1 = new System.Windows.Forms.Button();
			this.button2 = new System.Windows.Forms.Button();
			this.axOPOSPOSPrinter1 = new AxOposPOSPrinter_CCO.AxOPOSPOSPrinter();
			((System.ComponentModel.ISupportInitialize)(this.axOPOSPOSPrinter1)).BeginInit();
			this.SuspendLayout();
			// 
			// button1
			// 
			this.button1.Location = new System.Drawing.Point(32, 24);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(216, 40);
			this.button1.TabIndex = 0;
			this.button1.Text = "Transaction &Print";
			this.button1.Click += new System.EventHandler(this.button1_Click);
			// 
			// button2
			// 
			this.button2.Location = new System.Drawing.Point(280, 24);
			this.button2.Name = "button2";
			this.button2.Size = new System.Drawing.Size(80, 40);
			this.button2.TabIndex = 1;
			this.button2.Text = "E&xit";
			this.button2.Click += new System.EventHandler(this.button2_Click);
			// 
			// axOPOSPOSPrinter1
			// 
			this.axOPOSPOSPrinter1.Enabled = true;
			this.axOPOSPOSPrinter1.Location = new System.Drawing.Point(2, 3);
			this.axOPOSPOSPrinter1.Name = "axOPOSPOSPrinter1";
			this.axOPOSPOSPrinter1.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("axOPOSPOSPrinter1.OcxState")));
			this.axOPOSPOSPrinter1.Size = new System.Drawing.Size(18, 21);
			this.axOPOSPOSPrinter1.TabIndex = 2;
			// 
			// TransactionPrintDlg
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 14);
			this.ClientSize = new System.Drawing.Size(386, 88);
			this.ControlBox = false;
			this.Controls.Add(this.axOPOSPOSPrinter1);
			this.Controls.Add(this.button2);
			this.Controls.Add(this.button1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "TransactionPrintDlg";
			this.Text = "Transaction Print Test";
			this.Load += new System.EventHandler(this.TransactionPrintDlg_Load);
			((System.ComponentModel.ISupportInitialize)(this.axOPOSPOSPrinter1)).EndInit();
			this.ResumeLayout(false);

		}
		#endregion

		void TransactionPrintDlg_Load(object sender, System.EventArgs e)
		{
			try
			{
				// A failed Open disables the print button; Exit stays enabled so the dialog can
				// still be closed.
				if(opos.Open(this.SendLDN)!=OposPOSPrinter_CCO.OPOSPOSPrinterConst.OPOS_SUCCESS)
				{
					this.button1.Enabled = false;
					MessageBox.Show("This device("+this.SendLDN+") has not been registered, or cannot use.","Open",MessageBoxButtons.OK);
					return;
				}

				// ClaimDevice waits up to 1000 ms; on failure the device that was just opened is
				// closed again.
				if(opos.ClaimDevice(1000)!=OposPOSPrinter_CCO.OPOSPOSPrinterConst.OPOS_SUCCESS)
				{
					opos.Close();
					this.button1.Enabled = false;
					MessageBox.Show("ClaimDevice failed","Claim",MessageBoxButtons.OK);
					return;
				}
				opos.DeviceEnabled	=	true;
			}
			catch(Exception	unknownException)
			{
				this.button1.Enabled = false;
				MessageBox.Show("Start OPOS ERROR : "+unknownException.ToString(),"Exception",MessageBoxButtons.OK);
			}
		}
		/// <summary>
		/// All output between the two TransactionPrint calls is buffered and printed as a single
		/// job, ending with the cut.
		/// </summary>
		private void button1_Click(object sender, System.EventArgs e)
		{
			string	rightAlignString;
			string	centerAlignString;
			string	dateTimeString;
			DateTime now	= DateTime.Now;

			// The escape prefixes set the alignment for the text that follows: right for the phone
			// line, centered for the greeting and the timestamp.
			rightAlignString	=	"\x001B|rA"+"TEL (123)-456-7890\n\n\n";
			centerAlignString	=	"\x001B|cA"+"Thank you for coming to our shop!\n";
			// Format "u" yields yyyy-MM-dd HH:mm:ssZ but does not convert DateTime.Now to UTC, so
			// the trailing Z is printed next to local time.
			dateTimeString	=	string.Format("\x001B|cA{0:u}",now)+"\n\n";


			opos.TransactionPrint(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_TP_TRANSACTION);
		
			// Start printing
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,rightAlignString);
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,centerAlignString);
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,dateTimeString);

			// Amounts are fixed text: 10 + 20 + 30 + 40 + 50 = 150.00 before tax, 5% of that is
			// 7.50, making 157.50, and 200.00 paid minus 157.50 leaves 42.50 change. Changing any
			// item means editing every dependent figure by hand.
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,  "Chicken                             $10.00\n");
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,  "Hamburger                           $20.00\n");
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,  "Pizza                               $30.00\n");
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,  "Lemons                              $40.00\n");
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,  "Drink                               $50.00\n\n");   
			
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,  "Excluded tax                       $150.00\n");
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,  "\x001B|uC" + "Tax(5%)                              $7.50\n");
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,  "\x001B|bC\x001B|2C" + "Total         $157.50\n\n");

			// -- Change with the specified value
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,  "Payment                            $200.00\n");
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,  "Change                              $42.50\n\n");
			// Code 39 barcode of a fixed receipt number, spanning the full receipt line width,
			// centered, with its text printed below.
			opos.PrintBarCode(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT, "T359117A0000004", OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BCS_Code39, 40, opos.RecLineWidth, OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_CENTER, OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BC_TEXT_BELOW);
			opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT, "\x001B|fP");		// Paper cut
		
			// End
			opos.TransactionPrint(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_TP_NORMAL);

			//Error
			if(opos.ResultCode!=OposPOSPrinter_CCO.OPOSPOSPrinterConst.OPOS_SUCCESS)
			{
				// ResultCode reflects the closing TransactionPrint, the most recent call;
				// ClearOutput drops output still buffered on the device.
				MessageBox.Show("POS Printer can't use","Transaction Print",MessageBoxButtons.OK);
				opos.ClearOutput();
			}

		}

		/// <summary>
		/// Disposing the form also disables, releases and closes the printer.
		/// </summary>
		private void button2_Click(object sender, System.EventArgs e)
		{
			// Exit
			this.Dispose(true);
		}
	}
}
