/*
 * Runs each dialog against a fresh Bench and checks the receipt text written to the device folder,
 * plus the message boxes recorded. Parallelization is off because each Bench sets a process-wide
 * environment variable and synchronization context and reads every open form.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DialogTest.Tests
{
	public class DialogTests
	{
		/// <summary>
		/// Counts lines containing text, not occurrences, so two matches on one line count once.
		/// </summary>
		static int Count(string receipt, string text)
		{
			return receipt.Split('\n').Count(line => line.Contains(text));
		}

		[Fact]
		public void TransactionPrintPrintsTheReceipt()
		{
			using(Bench bench = new Bench())
			using(Form dialog = Bench.Start("transaction"))
			{
				Bench.Click(dialog, "button1");

				string receipt = bench.Receipt;
				// The phone line is right-aligned in 42 columns; the 18-character string gets 24
				// leading spaces and must be the receipt's very first line.
				Assert.StartsWith("TEL (123)-456-7890".PadLeft(42) + "\n", receipt);
				Assert.Contains("Chicken                             $10.00\nHamburger", receipt);
				Assert.Contains("\nTotal         $157.50\n", receipt);
				Assert.Contains("Change                              $42.50", receipt);
				Assert.Contains("[Code 39 barcode T359117A0000004]", receipt);
				Assert.EndsWith(" cut\n", receipt);
				// No message box appeared during a normal print.
				Assert.Empty(bench.Messages);
			}
		}

		[Fact]
		public void PrintBarcodePrintsEveryBarcode()
		{
			using(Bench bench = new Bench())
			using(Form dialog = Bench.Start("barcode"))
			{
				Bench.Click(dialog, "button1");

				string receipt = bench.Receipt;
				// Each of these barcodes appears on exactly one line.
				foreach(string barcode in new[]{"Code 39 barcode 012378901", "Code 93 barcode 0128765", "Interleaved 2 of 5 barcode 098321",
					"Code 128 barcode {ACODE 128", "Code 128 barcode {BCode 128", "Code 128 barcode {C123456"})
					Assert.Equal(1, Count(receipt, barcode));
				// Codabar is the one barcode expected on two lines.
				Assert.Equal(2, Count(receipt, "Codabar barcode A102456A"));
				Assert.EndsWith(" cut\n", receipt);
			}
		}

		[Theory]
		[InlineData("logo.bmp")]
		[InlineData("logo.png")]
		public void EachBitmapButtonPrintsTheChosenBitmap(string name)
		{
			using(Bench bench = new Bench())
			using(Form dialog = Bench.Start("bitmap"))
			{
				// Set before clicking, so the timer answers all three file dialogs with the same
				// 120-pixel-wide image.
				bench.FileToChoose = bench.Image(name, 120);
				Bench.Click(dialog, "button1", "button2", "button3");

				string receipt = bench.Receipt;
				// The three method headings must appear in button order, one each.
				Assert.Equal(new[]{"SetBitmap Method", "PrintBitmap Method", "PrintMemoryBitmap Method"},
					receipt.Split('\n').Where(line => line.EndsWith(" Method")));
				Assert.Equal(3, Count(receipt, "[bitmap 120x40 dots]"));
				Assert.Equal(3, Count(receipt, " cut"));
				Assert.Empty(bench.Messages);
			}
		}

		[Fact]
		public void BitmapButtonsPrintNothingWhenTheFileDialogIsCancelled()
		{
			using(Bench bench = new Bench())
			using(Form dialog = Bench.Start("bitmap"))
			{
				// FileToChoose stays null, so every file dialog is cancelled and no receipt file
				// is written.
				Bench.Click(dialog, "button1", "button2", "button3");

				Assert.Equal("", bench.Receipt);
			}
		}

		[Theory]
		[InlineData("transaction", "button1")]
		[InlineData("barcode", "button1")]
		[InlineData("bitmap", "button1", "button2", "button3")]
		public void AnUnregisteredDeviceTurnsThePrintButtonsOff(string dialogName, params string[] printButtons)
		{
			using(Bench bench = new Bench())
			using(Form dialog = Bench.Start(dialogName, "Unit9"))
			{
				// The message is already recorded when Start returns, so it is shown while the
				// dialog opens.
				Assert.Equal(new[]{"This device(Unit9) has not been registered, or cannot use."}, bench.Messages);
				Assert.All(printButtons, button => Assert.False(dialog.Controls[button].Enabled));
			}
		}

		[Fact]
		public void OnlyOneDialogAtATimeClaimsTheDeviceUntilItExits()
		{
			using(Bench bench = new Bench())
			using(Form first = Bench.Start("transaction"))
			using(Form second = Bench.Start("barcode"))
			{
				// The second dialog cannot claim the device while the first holds it, and its
				// print button is off.
				Assert.Equal(new[]{"ClaimDevice failed"}, bench.Messages);
				Assert.False(second.Controls["button1"].Enabled);

				// Clicking button2 closes the first dialog; only after that can a third dialog
				// claim the device and print.
				Bench.Click(first, "button2");
				Assert.True(first.IsDisposed);
				using(Form third = Bench.Start("barcode"))
				{
					Bench.Click(third, "button1");
					Assert.Contains("Codabar barcode", bench.Receipt);
				}
			}
		}

		[Fact]
		public void AnOpenCoverStopsTheTransactionAndDropsIt()
		{
			using(Bench bench = new Bench())
			using(Form dialog = Bench.Start("transaction"))
			{
				// A cover-open file in the device folder makes printing fail with a message and
				// write nothing.
				File.WriteAllText(Path.Combine(bench.Folder, "cover-open"), "");
				Bench.Click(dialog, "button1");
				Assert.Equal(new[]{"POS Printer can't use"}, bench.Messages);
				Assert.Equal("", bench.Receipt);

				File.Delete(Path.Combine(bench.Folder, "cover-open"));
				Bench.Click(dialog, "button1");
				// Exactly one Chicken line shows the failed transaction was dropped, not printed
				// later with the retry.
				Assert.Equal(1, Count(bench.Receipt, "Chicken"));
			}
		}
	}
}
