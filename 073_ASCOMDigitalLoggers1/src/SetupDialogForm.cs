/*
 * Builds the setup dialog in code and fills it from the ASCOM Profile. The constructor first lays
 * out the controls through InitializeComponent, which places each label and text box with
 * AddField. It then reads each value from the Profile, falling back to its default, and sets the
 * trace box from the logger. The read-only properties return whatever the boxes hold when the
 * dialog closes.
 */
using ASCOM.Utilities;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.DigitalLoggers1
{
	// The settings of the web switch: its IP address (with ":port" where it is not 80), the user and passcode that
	// curl sends, a name for each of the 8 outlets, and the trace log. It shows what the Profile holds; the driver
	// copies the values back and writes the Profile on OK.
	[ComVisible(false)]					// Form not registered for COM!
	public class SetupDialogForm : Form
	{
		private TraceLogger tl;
		private TextBox textBoxIPAddress;
		private TextBox textBoxUser;
		private TextBox textBoxPasscode;
		/// <summary>
		/// The array exists from construction, but its slots stay null until InitializeComponent
		/// fills them.
		/// </summary>
		private TextBox[] textBoxOutlet = new TextBox[8];
		private CheckBox chkTrace;
		private Button cmdOK;
		private Button cmdCancel;

		public SetupDialogForm(TraceLogger tlDriver)
		{
			tl = tlDriver;
			// This must run before the Profile reads below, because those reads write into the
			// boxes it creates.
			InitializeComponent();

			// The key and default arrays are parallel: index i pairs outlet i+1's key with its
			// default.
			string[] outletKeys = { Switch.ProfileOutlet1, Switch.ProfileOutlet2, Switch.ProfileOutlet3, Switch.ProfileOutlet4,
				Switch.ProfileOutlet5, Switch.ProfileOutlet6, Switch.ProfileOutlet7, Switch.ProfileOutlet8 };
			string[] outletDefaults = { Switch.ProfileOutlet1Default, Switch.ProfileOutlet2Default, Switch.ProfileOutlet3Default,
				Switch.ProfileOutlet4Default, Switch.ProfileOutlet5Default, Switch.ProfileOutlet6Default,
				Switch.ProfileOutlet7Default, Switch.ProfileOutlet8Default };
			using (Profile driverProfile = new Profile())
			{
				// GetValue looks up the driver id under the device type set here.
				driverProfile.DeviceType = "Switch";
				textBoxIPAddress.Text = driverProfile.GetValue(Switch.ASCOMDriverID, Switch.ProfileIPAddress, string.Empty, Switch.ProfileIPAddressDefault);
				textBoxUser.Text = driverProfile.GetValue(Switch.ASCOMDriverID, Switch.ProfileUser, string.Empty, Switch.ProfileUserDefault);
				textBoxPasscode.Text = driverProfile.GetValue(Switch.ASCOMDriverID, Switch.ProfilePasscode, string.Empty, Switch.ProfilePasscodeDefault);
				for (int i = 0; i < 8; i++)
				{
					textBoxOutlet[i].Text = driverProfile.GetValue(Switch.ASCOMDriverID, outletKeys[i], string.Empty, outletDefaults[i]);
				}
			}
			// The checkbox shows the logger's current state, not a Profile value.
			chkTrace.Checked = tl.Enabled;
		}

		public string IPAddress { get { return textBoxIPAddress.Text; } }
		public string User { get { return textBoxUser.Text; } }
		public string Passcode { get { return textBoxPasscode.Text; } }
		public string Outlet1Name { get { return textBoxOutlet[0].Text; } }
		public string Outlet2Name { get { return textBoxOutlet[1].Text; } }
		public string Outlet3Name { get { return textBoxOutlet[2].Text; } }
		public string Outlet4Name { get { return textBoxOutlet[3].Text; } }
		public string Outlet5Name { get { return textBoxOutlet[4].Text; } }
		public string Outlet6Name { get { return textBoxOutlet[5].Text; } }
		public string Outlet7Name { get { return textBoxOutlet[6].Text; } }
		public string Outlet8Name { get { return textBoxOutlet[7].Text; } }
		public bool LoggingEnabled { get { return chkTrace.Checked; } }

		/// <summary>
		/// Rows are 26 pixels apart, and the label sits 3 pixels below its box. For row 3, the
		/// label is at y=93 and the box at y=90.
		/// </summary>
		private TextBox AddField(string label, string name, int row)
		{
			Controls.Add(new Label { Text = label, Location = new Point(12, 15 + row * 26), AutoSize = true });
			TextBox box = new TextBox { Name = name, Location = new Point(110, 12 + row * 26), Size = new Size(180, 20), TabIndex = row };
			Controls.Add(box);
			return box;
		}

		/// <summary>
		/// Rows 0 to 10 hold the fields, row 11 the trace box and row 12 the buttons. The client
		/// height, 48+12*26=360, leaves room below that last row.
		/// </summary>
		private void InitializeComponent()
		{
			this.SuspendLayout();
			textBoxIPAddress = AddField("IP Address", "textBoxIPAddress", 0);
			textBoxUser = AddField("User", "textBoxUser", 1);
			textBoxPasscode = AddField("Passcode", "textBoxPasscode", 2);
			textBoxPasscode.UseSystemPasswordChar = true;
			for (int i = 0; i < 8; i++)
			{
				textBoxOutlet[i] = AddField("Outlet " + (i + 1) + " name", "textBoxOutlet" + (i + 1), i + 3);
			}
			chkTrace = new CheckBox { Name = "chkTrace", Text = "Trace on", Location = new Point(12, 12 + 11 * 26), AutoSize = true, TabIndex = 11 };
			cmdOK = new Button { Name = "cmdOK", Text = "OK", DialogResult = DialogResult.OK, Location = new Point(134, 12 + 12 * 26), Size = new Size(75, 24), TabIndex = 12 };
			cmdCancel = new Button { Name = "cmdCancel", Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(215, 12 + 12 * 26), Size = new Size(75, 24), TabIndex = 13 };
			this.Controls.Add(chkTrace);
			this.Controls.Add(cmdOK);
			this.Controls.Add(cmdCancel);
			this.AcceptButton = cmdOK;
			this.CancelButton = cmdCancel;
			this.ClientSize = new Size(302, 48 + 12 * 26);
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "SetupDialogForm";
			this.Text = "Digital Loggers Web Switch 1 Setup";
			this.StartPosition = FormStartPosition.CenterScreen;
			this.ResumeLayout(false);
			this.PerformLayout();
		}
	}
}
