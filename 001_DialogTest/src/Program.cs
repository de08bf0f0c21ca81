using System;
using System.Windows.Forms;

namespace DialogTest
{
	/// <summary>
	/// Starts the dialog named by the first argument (transaction, barcode or bitmap) on the
	/// logical device named by the second, Unit1 when it is absent.
	/// </summary>
	public class Program
	{
		[STAThread]
		static int Main(string[] args)
		{
			Form dialog = CreateDialog(args);
			if(dialog == null)
			{
				Console.Error.WriteLine("Usage: DialogTest.exe transaction|barcode|bitmap [LDN]");
				return 1;
			}
			Application.Run(dialog);
			return 0;
		}

		public static Form CreateDialog(string[] args)
		{
			string ldn = args.Length > 1 ? args[1] : "Unit1";
			switch(args.Length > 0 ? args[0] : "")
			{
				case "transaction":	return new TransactionPrintDlg{SendLDN = ldn};
				case "barcode":		return new PrintBarcodeDlg{SendLDN = ldn};
				case "bitmap":		return new PrintBitmapDlg{SendLDN = ldn};
				default:			return null;
			}
		}
	}
}
