/*
 * Opens an OPOS receipt printer when the dialog loads and offers three ways to print an image file
 * the user picks. SetBitmap stores the image and an escape sequence prints it, PrintBitmap prints
 * it directly, and PrintMemoryBitmap sends BMP bytes built in memory. Each print handler first
 * asks ShowFileOpenDialog for a path and stops if the result is empty. Start-up runs open, claim
 * and enable on the shared opos instance, and any failure disables the three print buttons. The
 * Exit button disposes the form, which disables, releases and closes the device in reverse order.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Imaging;
using System.Text;

namespace DialogTest
{
	/// <summary>
	/// Summary description for PrintBitmapDlg.
	/// </summary>
	public class PrintBitmapDlg : System.Windows.Forms.Form
	{
		/// <summary>
		/// COM object used by every handler; the ActiveX control field is placed on the form, but
		/// no method in this class calls it.
		/// </summary>
		private OposPOSPrinter_CCO.OPOSPOSPrinterClass opos = new OposPOSPrinter_CCO.OPOSPOSPrinterClass();

		private AxOposPOSPrinter_CCO.AxOPOSPOSPrinter axOPOSPOSPrinter1;

		/// <summary>
		/// Logical device name read by the Load handler, so it must be set before the form is
		/// shown.
		/// </summary>
		public	string	SendLDN{get;set;}
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.Button button1;
		private System.Windows.Forms.Button button2;
		private System.Windows.Forms.Button button3;
		private System.Windows.Forms.Button button4;

		public PrintBitmapDlg()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Device teardown runs only on explicit disposal, in the reverse of the open, claim
			// and enable order used at load.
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PrintBitmapDlg));
			this.button1 = new System.Windows.Forms.Button();
			this.axOPOSPOSPrinter1 = new AxOposPOSPrinter_CCO.AxOPOSPOSPrinter();
			this.button2 = new System.Windows.Forms.Button();
			this.button3 = new System.Windows.Forms.Button();
			this.button4 = new System.Windows.Forms.Button();
			((System.ComponentModel.ISupportInitialize)(this.axOPOSPOSPrinter1)).BeginInit();
			this.SuspendLayout();
			// 
			// button1
			// 
			this.button1.Location = new System.Drawing.Point(38, 16);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(244, 40);
			this.button1.TabIndex = 2;
			this.button1.Text = "SetBitmap Method";
			this.button1.Click += new System.EventHandler(this.button1_Click);
			// 
			// axOPOSPOSPrinter1
			// 
			this.axOPOSPOSPrinter1.Enabled = true;
			this.axOPOSPOSPrinter1.Location = new System.Drawing.Point(0, 22);
			this.axOPOSPOSPrinter1.Name = "axOPOSPOSPrinter1";
			this.axOPOSPOSPrinter1.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("axOPOSPOSPrinter1.OcxState")));
			this.axOPOSPOSPrinter1.Size = new System.Drawing.Size(29, 32);
			this.axOPOSPOSPrinter1.TabIndex = 4;
			// 
			// button2
			// 
			this.button2.Location = new System.Drawing.Point(38, 67);
			this.button2.Name = "button2";
			this.button2.Size = new System.Drawing.Size(244, 40);
			this.button2.TabIndex = 5;
			this.button2.Text = "PrintBitmap Method";
			this.button2.Click += new System.EventHandler(this.button2_Click);
			// 
			// button3
			// 
			this.button3.Location = new System.Drawing.Point(36, 119);
			this.button3.Name = "button3";
			this.button3.Size = new System.Drawing.Size(244, 40);
			this.button3.TabIndex = 6;
			this.button3.Text = "PrintMemoryBitmap Method";
			this.button3.Click += new System.EventHandler(this.button3_Click);
			// 
			// button4
			// 
			this.button4.Location = new System.Drawing.Point(36, 186);
			this.button4.Name = "button4";
			this.button4.Size = new System.Drawing.Size(244, 40);
			this.button4.TabIndex = 7;
			this.button4.Text = "Exit";
			this.button4.Click += new System.EventHandler(this.button4_Click);
			// 
			// PrintBitmapDlg
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 14);
			this.ClientSize = new System.Drawing.Size(317, 249);
			this.ControlBox = false;
			this.Controls.Add(this.button4);
			this.Controls.Add(this.button3);
			this.Controls.Add(this.button2);
			this.Controls.Add(this.axOPOSPOSPrinter1);
			this.Controls.Add(this.button1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Name = "PrintBitmapDlg";
			this.Text = "Print Bitmap Test";
			this.Load += new System.EventHandler(this.PrintBitmapDlg_Load);
			((System.ComponentModel.ISupportInitialize)(this.axOPOSPOSPrinter1)).EndInit();
			this.ResumeLayout(false);

		}
		#endregion

		void PrintBitmapDlg_Load(object sender, System.EventArgs e)
		{
			try
			{
				// Any start-up failure disables all three print buttons but leaves Exit (button4)
				// usable.
				if(opos.Open(this.SendLDN)!=OposPOSPrinter_CCO.OPOSPOSPrinterConst.OPOS_SUCCESS)
				{
					this.button1.Enabled = false;
					this.button2.Enabled = false;
					this.button3.Enabled = false;
					MessageBox.Show("This device("+this.SendLDN+") has not been registered, or cannot use.","Open",MessageBoxButtons.OK);
					return;
				}

				// ClaimDevice waits up to 1000 ms; on failure the device that was already opened
				// is closed again.
				if(opos.ClaimDevice(1000)!=OposPOSPrinter_CCO.OPOSPOSPrinterConst.OPOS_SUCCESS)
				{
					opos.Close();
					this.button1.Enabled = false;
					this.button2.Enabled = false;
					this.button3.Enabled = false;
					MessageBox.Show("ClaimDevice failed","START",MessageBoxButtons.OK);
					return;
				}
				opos.DeviceEnabled	=	true;
			}
			catch(Exception	unknownException)
			{
				this.button1.Enabled = false;
				this.button2.Enabled = false;
				this.button3.Enabled = false;
				MessageBox.Show("Start OPOS ERROR : "+unknownException.ToString(),"START",MessageBoxButtons.OK);
			}
		}

		/// <summary>
		/// Returns the chosen path, or an empty string for any result other than OK; every caller
		/// treats an empty string as "do nothing".
		/// </summary>
		private string	ShowFileOpenDialog()
		{
			OpenFileDialog	openDlg		=	new	OpenFileDialog();
			DialogResult	dlgResult	=	DialogResult.Cancel;

			// Set the dialog info
			openDlg.Title			= "Select Image file to print";
			openDlg.FileName		= "Logo";
			// The first filter entry, image extensions, is the one selected when the dialog opens;
			// the second allows any file.
			openDlg.Filter			= "Image files (*.jpg, *.png, *.gif, *.bmp, *.pcx, *.tiff, *.tif) | *.jpg; *.png; *.gif; *.bmp; *.pcx; *.tiff; *.tif; | all files (*.*) | *.*";
			openDlg.InitialDirectory= System.IO.Directory.GetCurrentDirectory();

			// Open the dialog
			dlgResult	=	openDlg.ShowDialog();

			// Evaluate the file name
			if(dlgResult == DialogResult.OK)
			{
				// Return the file path
				return	openDlg.FileName;
			}
			else
			{
				// Return a null string
				return	"";
			}
		}

		private void button1_Click(object sender, System.EventArgs e)
		{
			string	imageFilePath;
			// The escape sequence in optionString prints the bitmap stored as number 1 by the
			// SetBitmap call below; SetBitmap itself only registers the image.
			string	optionString	=	"\x001B|1B"+"\n\n";

			//ShowFileOpenDialog menthod
			imageFilePath	=	ShowFileOpenDialog();
			if(imageFilePath.Length == 0)			//	Canceled
				return;

			//SetBitmap Method	
			try
			{
				// Select of letter quality
				opos.RecLetterQuality	=	true;

				// Start printing
				opos.SetBitmap(1,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,imageFilePath,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BM_ASIS,-2);
				// SetBitmap comes before the transaction starts because it registers the image
				// rather than printing it. The image appears on paper where optionString is
				// printed.
				opos.TransactionPrint(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_TP_TRANSACTION);
				opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"SetBitmap Method\n\n");
				opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,optionString);
				opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT, "\x001B|fP");
				// End printing
				opos.TransactionPrint(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_TP_NORMAL);

			}
			catch(Exception unknownException)
			{
				// Only exceptions reach this report; ClearOutput discards whatever part of the
				// transaction was already buffered.
				MessageBox.Show("POS Printer can't use"+unknownException.ToString(),"SetBitmap",MessageBoxButtons.OK);
				opos.ClearOutput();
			}
		}

		private void button2_Click(object sender, System.EventArgs e)
		{
			string	imageFilePath;

			//ShowFileOpenDialog menthod
			imageFilePath	=	ShowFileOpenDialog();
			if(imageFilePath.Length == 0)			//	Canceled
				return;

			
			//PrintBitmap Method
			try
			{
				// Select of letter quality
				opos.RecLetterQuality	=	true;

				// Start printing
				opos.TransactionPrint(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_TP_TRANSACTION);
				opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"PrintBitmap Method\n\n");
				// PTR_BM_ASIS prints the image at its own pixel width instead of scaling it to the
				// line.
				opos.PrintBitmap(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,imageFilePath,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BM_ASIS,-2);
				opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT, "\x001B|fP");
				// End printing
				opos.TransactionPrint(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_TP_NORMAL);

			}
			catch(Exception unknownException)
			{
				MessageBox.Show("POS Printer can't use"+unknownException.ToString(),"PrintBitmap",MessageBoxButtons.OK);
				opos.ClearOutput();
			}
		}

		private void button3_Click(object sender, System.EventArgs e)
		{
			string	imageFilePath;

			//ShowFileOpenDialog menthod
			imageFilePath	=	ShowFileOpenDialog();
			if(imageFilePath.Length == 0)			//	Canceled
				return;

			//PrintMemoryBitmap method
			try
			{
				System.IO.MemoryStream bmpStream	=	new	System.IO.MemoryStream();
				Image image					=	Image.FromFile(imageFilePath);
				// Whatever the file's own format, the bytes are a BMP, as PTR_BMT_BMP below declares.
				image.Save(bmpStream,ImageFormat.Bmp);
				// The image is disposed as soon as it has been saved to the stream, which releases
				// the lock Image.FromFile holds on the file.
				image.Dispose();
				byte[]	newData				=	bmpStream.ToArray();
	
				// Change to the streamData
				StringBuilder newStringBuffer	=	new	StringBuilder();
				// Each byte becomes exactly three zero-padded decimal digits, matching
				// OPOS_BC_DECIMAL below. For example, bytes 66, 77, 7 become "066077007", so the
				// string is three times the byte count.
				for(int i=0;i<newData.Length;i++)
				{
					newStringBuffer.AppendFormat("{0:D3}",newData[i]);
				}

				// Start printing
				opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,"PrintMemoryBitmap Method\n\n");

				// BinaryConversion applies to the string parameters of later calls. It is switched
				// to decimal only around PrintMemoryBitmap and set back to none before the next
				// PrintNormal, which sends plain text.
				opos.BinaryConversion	=	OposPOSPrinter_CCO.OPOSPOSPrinterConst.OPOS_BC_DECIMAL;
				// No TransactionPrint wraps this handler, so each call goes to the printer as it
				// is made. A non-success return is reported, but the cut is still sent afterward.
				if(opos.PrintMemoryBitmap(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT,newStringBuffer.ToString(),OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BMT_BMP,OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_BM_ASIS,-2)!=OposPOSPrinter_CCO.OPOSPOSPrinterConst.OPOS_SUCCESS)
				{
					MessageBox.Show("Failed to use PrintMemoryBitmap method","PrintMemoryBitmap",MessageBoxButtons.OK);
				}
				opos.BinaryConversion	=	OposPOSPrinter_CCO.OPOSPOSPrinterConst.OPOS_BC_NONE;

				// End printing
				opos.PrintNormal(OposPOSPrinter_CCO.OPOSPOSPrinterConst.PTR_S_RECEIPT, "\x001B|fP");
			}
			catch(Exception unknownException)
			{
				// Exceptions from loading or converting the image land here as well as printer
				// errors; ClearOutput discards pending output.
				MessageBox.Show("POS Printer can't use"+unknownException.ToString(),"PrintMemoryBitmap",MessageBoxButtons.OK);
				opos.ClearOutput();
			}
		}

		/// <summary>
		/// Disposing the form also disables, releases and closes the printer.
		/// </summary>
		private void button4_Click(object sender, System.EventArgs e)
		{
			// Exit
			this.Dispose(true);
		}
	}
}
