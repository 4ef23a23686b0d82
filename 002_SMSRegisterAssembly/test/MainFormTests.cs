/*
 * Drives the registration tool's window from xUnit tests. RunTool starts the tool's non-public
 * Main on an STA thread, waits for the main window to become active, runs the test's steps on its
 * message loop, closes the window and rethrows any failure on the test thread. Click presses a
 * button and uses a timer to hand over whatever extra form opens. The tests check the controls,
 * the browse dialog, the success message after RegAsm registration and each error message, then
 * remove the class key.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using SMSRegisterAssembly;
using Xunit;
using Timer = System.Windows.Forms.Timer;

public class MainFormTests
{
	/// <summary>
	/// Registry key of the plug-in class; the tests read its TypeLib subkey and delete the whole
	/// tree afterwards.
	/// </summary>
	const string ClassKey = "CLSID\\{cf4c4d03-58be-4d23-a01e-251373374644}";
	static readonly Assembly Plugin = typeof(InboundPluginExampleVBDOTNET.Example).Assembly;

	// Runs the tool's Main on its own thread and the steps on its message loop once the window is active.
	static void RunTool(Action<MainForm> steps)
	{
		Exception error = null;
		Thread thread = new Thread(() =>
		{
			// Main blocks this thread inside its message loop, so the timer, which ticks inside
			// that loop, polls every 100 ms for the window.
			Timer start = new Timer { Interval = 100 };
			start.Tick += (s, e) =>
			{
				MainForm form = Form.ActiveForm as MainForm;
				if (form == null) return;
				start.Stop();
				// BeginInvoke queues the steps to run after this tick handler returns.
				form.BeginInvoke((Action)(() =>
				{
					try { steps(form); } catch (Exception ex) { error = ex; }
					form.Close();
				}));
			};
			start.Start();
			typeof(MainForm).GetMethod("Main", BindingFlags.Static | BindingFlags.NonPublic).Invoke(null, null);
		});
		// Windows Forms and its common dialogs need a single-threaded apartment.
		thread.SetApartmentState(ApartmentState.STA);
		thread.IsBackground = true;
		thread.Start();
		// The 60-second bound makes a hung window fail the test instead of blocking it;
		// IsBackground lets the process exit anyway.
		Assert.True(thread.Join(60000), "the window did not close");
		if (error != null) throw error;
	}

	// Clicks the button and hands the modal form it opens to handle; null when none opens.
	static string Click(MainForm form, string button, Func<Form, string> handle)
	{
		while (Form.ActiveForm != form) Application.DoEvents();
		string result = null;
		Timer timer = new Timer { Interval = 100 };
		timer.Tick += (s, e) =>
		{
			// Any open form other than the main window counts as the dialog.
			Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f != form);
			if (dialog == null) return;
			timer.Stop();
			result = handle(dialog);
		};
		timer.Start();
		((Button)form.Controls.Find(button, true)[0]).PerformClick();
		// Stopping here keeps a later tick from calling handle after the click has returned;
		// result stays null if no dialog appeared.
		timer.Stop();
		return result;
	}

	static string Register(MainForm form, string path)
	{
		form.Controls.Find("textFileName", true)[0].Text = path;
		return Click(form, "btnRegisterAssembly", box =>
		{
			box.Close();
			return (string)box.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(box);
		});
	}

	[Fact]
	public void StartOpensWindowWithIconAndControls()
	{
		RunTool(form =>
		{
			Assert.Equal("callevo SMS .NET Inbound Plug-in Registration Tool", form.Text);
			Assert.Equal(16, form.Icon.Width);
			foreach (string name in new[] { "groupBox1", "labFileName", "textFileName", "btnBrowse", "btnRegisterAssembly" })
				Assert.True(form.Controls.Find(name, true).Single().Visible, name);
		});
	}

	[Fact]
	public void BrowsePutsPickedPathIntoFileNameBox()
	{
		RunTool(form =>
		{
			Click(form, "btnBrowse", dialog =>
			{
				// Opens the plug-in's folder first: the folder that the dialog remembers may be gone.
				foreach (string path in new[] { Path.GetDirectoryName(Plugin.Location), Plugin.Location })
				{
					dialog.Controls.OfType<ComboBox>().First(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = path;
					dialog.Controls.OfType<Button>().Single(b => b.Text == "Open").PerformClick();
				}
				return null;
			});
			Assert.Equal(Plugin.Location, form.Controls.Find("textFileName", true)[0].Text);
		});
	}

	[Fact]
	public void RegisterWritesTypeLibOfPluginRegisteredByRegAsm()
	{
		try
		{
			// Registers the plug-in's class first, so the tool can find its class key.
			Assembly.Load("RegAsm").EntryPoint.Invoke(null, new object[] { new[] { Plugin.Location } });
			RunTool(form => Assert.Equal("Typelib GUID for SMS Inbound Plug-in assembly registered OK.", Register(form, Plugin.Location)));
			// The expected value is the assembly's GuidAttribute wrapped in braces.
			string typeLib = "{" + Plugin.GetCustomAttribute<GuidAttribute>().Value + "}";
			Assert.Equal(typeLib, Registry.ClassesRoot.OpenSubKey(ClassKey + "\\TypeLib").GetValue(""));
		}
		finally
		{
			Registry.ClassesRoot.DeleteSubKeyTree(ClassKey, false);
		}
	}

	[Fact]
	public void RegisterErrorsSayTheirOwnMessageAndWriteNoKey()
	{
		string notAssembly = Path.GetTempFileName();
		File.WriteAllText(notAssembly, "not an assembly");
		// Clears any leftover key, so the final null check sees only what these registrations
		// wrote.
		Registry.ClassesRoot.DeleteSubKeyTree(ClassKey, false);
		try
		{
			RunTool(form =>
			{
				// An empty path opens no message box, so Register returns null.
				Assert.Null(Register(form, ""));
				Assert.Equal("File does not exist", Register(form, notAssembly + ".missing.dll"));
				Assert.Equal("File is not a .NET assembly\t", Register(form, notAssembly));
				Assert.Equal("Cannot find a typelib GUID in the assembly", Register(form, typeof(MainForm).Assembly.Location));
				Assert.Equal("Could not find a class implementing ISMSReceiver in the assembly.", Register(form, GetType().Assembly.Location));
				// Without a RegAsm run the plug-in has no class key, so the tool fails at the
				// registry lookup.
				Assert.StartsWith("Could not find class ID in registry", Register(form, Plugin.Location));
			});
			Assert.Null(Registry.ClassesRoot.OpenSubKey(ClassKey));
		}
		finally
		{
			File.Delete(notAssembly);
		}
	}
}
