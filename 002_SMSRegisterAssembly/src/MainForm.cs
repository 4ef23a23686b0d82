using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.Win32;

namespace SMSRegisterAssembly
{
	/// <summary>
	/// Registers the type library of an SMS inbound plug-in assembly.
	/// </summary>
	public class MainForm : System.Windows.Forms.Form
	{
		private System.Windows.Forms.OpenFileDialog openFileDialog1;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.TextBox textFileName;
		private System.Windows.Forms.Label labFileName;
		private System.Windows.Forms.Button btnBrowse;
		private System.Windows.Forms.Button btnRegisterAssembly;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public MainForm()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(MainForm));
			this.openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.labFileName = new System.Windows.Forms.Label();
			this.btnRegisterAssembly = new System.Windows.Forms.Button();
			this.btnBrowse = new System.Windows.Forms.Button();
			this.textFileName = new System.Windows.Forms.TextBox();
			this.groupBox1.SuspendLayout();
			this.SuspendLayout();
			// 
			// groupBox1
			// 
			this.groupBox1.Controls.Add(this.labFileName);
			this.groupBox1.Controls.Add(this.btnRegisterAssembly);
			this.groupBox1.Controls.Add(this.btnBrowse);
			this.groupBox1.Controls.Add(this.textFileName);
			this.groupBox1.Location = new System.Drawing.Point(0, 0);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(581, 98);
			this.groupBox1.TabIndex = 1;
			this.groupBox1.TabStop = false;
			this.groupBox1.Text = "Select a .NET Assembly that implements ISMSReceiver";
			// 
			// labFileName
			// 
			this.labFileName.Location = new System.Drawing.Point(10, 19);
			this.labFileName.Name = "labFileName";
			this.labFileName.Size = new System.Drawing.Size(100, 16);
			this.labFileName.TabIndex = 2;
			this.labFileName.Text = "&File Name";
			// 
			// btnRegisterAssembly
			// 
			this.btnRegisterAssembly.Location = new System.Drawing.Point(259, 66);
			this.btnRegisterAssembly.Name = "btnRegisterAssembly";
			this.btnRegisterAssembly.Size = new System.Drawing.Size(80, 24);
			this.btnRegisterAssembly.TabIndex = 5;
			this.btnRegisterAssembly.Text = "&Register";
			this.btnRegisterAssembly.Click += new System.EventHandler(this.btnRegister_Click_1);
			// 
			// btnBrowse
			// 
			this.btnBrowse.Location = new System.Drawing.Point(497, 38);
			this.btnBrowse.Name = "btnBrowse";
			this.btnBrowse.TabIndex = 4;
			this.btnBrowse.Text = "&Browse...";
			this.btnBrowse.Click += new System.EventHandler(this.Browse_Click_1);
			// 
			// textFileName
			// 
			this.textFileName.Location = new System.Drawing.Point(10, 39);
			this.textFileName.Name = "textFileName";
			this.textFileName.Size = new System.Drawing.Size(480, 20);
			this.textFileName.TabIndex = 3;
			this.textFileName.Text = "";
            // 
            // openFileDialog1
            // 
            this.openFileDialog1.Filter = ".NET Assembly Files | *.dll";
			// 
			// MainForm
			//
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(582, 98);
			this.Controls.Add(this.groupBox1);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Name = "MainForm";
			this.Text = "callevo SMS .NET Inbound Plug-in Registration Tool";
			this.Load += new System.EventHandler(this.MainForm_Load);
			this.groupBox1.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		[STAThread]
		static void Main() 
		{
			Application.Run(new MainForm());
		}

		private void Browse_Click_1(object sender, System.EventArgs e)
		{
			this.openFileDialog1.ShowDialog();
			// The dialog result is not checked, so on cancel the box keeps whatever FileName held
			// before, which is empty until a file has been picked.
			this.textFileName.Text = this.openFileDialog1.FileName;
		}

		private void btnRegister_Click_1(object sender, System.EventArgs e)
		{
			try
			{
				// An empty path ends silently with no message.
				if (this.textFileName.Text.Length < 1)
				{
					return;
				} // if			

				Assembly assembly = null;
				try
				{
					// The loaded assembly stays in this process until the tool exits.
					assembly = Assembly.LoadFrom(this.textFileName.Text);
				}
				catch(System.IO.FileNotFoundException)
				{
					MessageBox.Show(this, "File does not exist", Form.ActiveForm.Text);
					return;
				} // try
				catch (System.BadImageFormatException)
				{
					MessageBox.Show(this, "File is not a .NET assembly\t", Form.ActiveForm.Text);
					return;
				} // try
	
				// Find the GUID for the type library in the assembly
				Object[] arrayAttributes = assembly.GetCustomAttributes(false);

				GuidAttribute attributeGuid = null;
				for (int i=0; i < arrayAttributes.Length; i++)
				{
					// Only an exact GuidAttribute counts, and the first one found is used.
					if (typeof(GuidAttribute) == arrayAttributes[i].GetType())
					{
						attributeGuid = (GuidAttribute)arrayAttributes[i];
						break;
					} // if
				} // for

				if (null == attributeGuid)
				{
					// GUID not found - cannot register this assembly as a type library in the registry
					MessageBox.Show(this, "Cannot find a typelib GUID in the assembly", Form.ActiveForm.Text);
					return;
				} // if

				// GUID for the ISMSReceiver interface
				Guid guidSMSReceiverInterface = new Guid("72EBBDD1-CCDC-4AFC-82A1-CCFE25459B8A");
				// Enumerate all the modules in the assembly
				foreach (Module moduleFound in assembly.GetModules())
				{
					foreach (Type typeFound in moduleFound.GetTypes())
					{
						// Enumerate all the interfaces supported by all the classes in the assembly
						foreach (Type interfaceFound in typeFound.GetInterfaces())
						{
							// The first class whose interfaces include the fixed ISMSReceiver GUID
							// is registered, and the rest of the assembly is not searched.
							if (guidSMSReceiverInterface == interfaceFound.UnderlyingSystemType.GUID)
							{
								// Found a class that implements the ISMSReceiver interface - use the class ID
								RegistryKey rkClassesRoot = Registry.ClassesRoot;	
								// The key is opened writable, so the class must already be
								// registered for COM and the user needs write access to the
								// classes root.
								RegistryKey rkClass = rkClassesRoot.OpenSubKey("CLSID\\{" +  typeFound.GUID.ToString() + "}", true);
								if (null == rkClass)
								{
									// Class is not registered for COM Interop
									MessageBox.Show(this, "Could not find class ID in registry for class that implements the ISMSReceiver interface." +
														  "\nCheck assembly has been registered for COM Interop with regasm.exe", 
													  Form.ActiveForm.Text);
									return;
								}								
								RegistryKey rkTypeLibSubKey = rkClass.CreateSubKey("TypeLib");								
								// GuidAttribute.Value carries no braces, so they are added to
								// match the form of the CLSID key name.
								rkTypeLibSubKey.SetValue("", "{" + attributeGuid.Value + "}");
								rkTypeLibSubKey.Close();
								rkClass.Close();
								rkClassesRoot.Close();
								MessageBox.Show(this, "Typelib GUID for SMS Inbound Plug-in assembly registered OK.", Form.ActiveForm.Text);
								return;
							} // if
						} // foreach							
					} // foreach
				} // foreach
				
				MessageBox.Show(this, "Could not find a class implementing ISMSReceiver in the assembly.", Form.ActiveForm.Text);
			} // try
			catch
			{
				// Any exception other than the two load errors, such as a type load failure,
				// propagates out of the handler.
				throw;
			}
		}

		private void MainForm_Load(object sender, System.EventArgs e)
		{
		}
	}
}
