/*
 * A test harness stands in for a person at the dialogs. It creates a temporary device folder and
 * points OPOS_DEVICES at it. A 50 ms WinForms timer watches Application.OpenForms and answers each
 * new message box or file dialog. Tests start a dialog with Start, press buttons with Click, then
 * read Receipt and Messages.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;

namespace DialogTest.Tests
{
	/// <summary>
	/// A person at the dialogs: a registered device of the test's own, and the modal message
	/// boxes and file dialogs answered from a WinForms timer as they open (under Mono both are
	/// forms in Application.OpenForms).
	/// </summary>
	sealed class Bench : IDisposable
	{
		public const string Device = "Unit1";
		public readonly List<string> Messages = new List<string>();
		/// <summary>The file chosen in a file dialog; null cancels it.</summary>
		public string FileToChoose;
		/// <summary>
		/// A random folder under the temp path, so each Bench starts empty; Dispose deletes it with
		/// everything inside.
		/// </summary>
		readonly string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
		readonly System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer{Interval = 50};
		/// <summary>
		/// Each form is handled at most once, because HashSet.Add returns false for a form already
		/// seen; forms that are neither kind are still added and then ignored.
		/// </summary>
		readonly HashSet<Form> answered = new HashSet<Form>();

		public Bench()
		{
			Directory.CreateDirectory(Folder);
			// Folder, created just above, is the only device subfolder under root, so another name
			// such as Unit9 finds nothing.
			Environment.SetEnvironmentVariable("OPOS_DEVICES", root);
			SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
			// Ticks come through the running message loop, including the loop of a modal box, so
			// boxes are answered while the dialog code waits on them.
			timer.Tick += delegate { Answer(); };
			timer.Start();
		}

		public string Folder { get { return Path.Combine(root, Device); } }

		public string Receipt
		{
			get
			{
				string receipt = Path.Combine(Folder, "receipt.txt");
				// A missing file reads as "", which tests use to mean nothing was printed.
				return File.Exists(receipt) ? File.ReadAllText(receipt) : "";
			}
		}

		public static Form Start(string dialog, string ldn = Device)
		{
			Form form = Program.CreateDialog(new[]{dialog, ldn});
			form.Show();
			return form;
		}

		public static void Click(Form form, params string[] buttons)
		{
			foreach(string button in buttons)
				((Button)form.Controls[button]).PerformClick();
		}

		public string Image(string name, int width)
		{
			string file = Path.Combine(root, name);
			using(Bitmap image = new Bitmap(width, 40))
				image.Save(file, name.EndsWith(".png") ? ImageFormat.Png : ImageFormat.Bmp);
			return file;
		}

		void Answer()
		{
			// ToArray takes a snapshot because pressing a button closes forms and changes
			// OpenForms during the loop.
			foreach(Form form in Application.OpenForms.Cast<Form>().Where(answered.Add).ToArray())
			{
				FieldInfo text = form.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic);
				List<Control> controls = All(form).ToList();
				if(text != null)
				{
					Messages.Add((string)text.GetValue(form));
					Press(controls, "OK");
				}
				else if(form.GetType().Name == "DialogForm")
				{
					// The path goes into the combo box whose text is Logo before Open is pressed;
					// with FileToChoose null the dialog is cancelled instead.
					if(FileToChoose != null)
						controls.OfType<ComboBox>().First(c => c.Text == "Logo").Text = FileToChoose;
					Press(controls, FileToChoose != null ? "Open" : "Cancel");
				}
			}
		}

		static void Press(List<Control> controls, string text)
		{
			controls.OfType<Button>().First(b => b.Text == text).PerformClick();
		}

		static IEnumerable<Control> All(Control parent)
		{
			// Walks the tree depth-first, each control before its own children.
			return parent.Controls.Cast<Control>().SelectMany(c => new[]{c}.Concat(All(c)));
		}

		public void Dispose()
		{
			// The timer stops first, so no Answer runs against a folder being deleted.
			timer.Dispose();
			Directory.Delete(root, true);
		}
	}
}
