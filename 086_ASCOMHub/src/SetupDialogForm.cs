/*
 * Setup dialog that lets the user pick a safety monitor driver for each hub row, configure it,
 * connect it, and watch its safe state live. InitUI works on clones of SafetyMonitor's selected
 * and available tables and builds one row per slot: a combo box, a setup button, a connect button
 * and an LED label, all found again later by name. Column 2 of each selected row holds its state,
 * which moves from "" to "Idle" (setupDialogMe/setSetupDialogCompleted) to "Connected" (connectMe)
 * and back. OK commits the tables only when SafetyMonitor.canEdit is true, and both OK and Cancel
 * release drivers in state Idle or Connected and stop the timer. A one-second timer calls
 * showHubStatus, which blinks each LED and the overall panel.
 */
using System;
using System.Windows.Forms;
using ASCOM.Utilities;
using System.Linq;
using System.Collections.Generic;

namespace ASCOM.Hub
{
    [System.Runtime.InteropServices.ComVisible(false)]				// Form not registered for COM!
    public partial class SetupDialogForm : System.Windows.Forms.Form
    {
        /// <summary>
        /// These statics are copied from SafetyMonitor when the class is first used, and the array
        /// sizes below come from thisNumAvailableComboBoxes; thisNumActiveComboBoxes is recomputed
        /// in InitUI.
        /// </summary>
        internal static int thisNumActiveComboBoxes = SafetyMonitor.numActiveComboBoxes;
        internal static int thisNumAvailableSafetyMonitors = SafetyMonitor.numAvailableSafetyMonitors;
        internal static int thisNumAvailableComboBoxes = SafetyMonitor.numAvailableComboBoxes;
        /// <summary>
        /// Working copy of the selection table, one row per slot: column 0 is the driver id shown
        /// in the combo and passed to DriverAccess, column 1 the matching second column of the
        /// available table, column 2 the row state.
        /// </summary>
        internal static string[,] thisSelectedSubSafetyMonitors = new string[thisNumAvailableComboBoxes,3];
        /// <summary>
        /// Static, so each new form replaces the timer held here; the constructor creates it and OK
        /// or Cancel disposes it.
        /// </summary>
        internal static System.Timers.Timer aTimer;
		private System.Windows.Forms.Button okBut;
		private System.Windows.Forms.Button cmdCancel;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.PictureBox picASCOM;
		private System.Windows.Forms.CheckBox chkTrace;
        private System.Windows.Forms.Label copyright;       
        /// <summary>
        /// Driver objects for each row; selectMe fills an entry, and OK or Cancel disposes it when
        /// the row's state is Idle or Connected.
        /// </summary>
        private DriverAccess.SafetyMonitor[] thisSubSafetyMonitors = new DriverAccess.SafetyMonitor[thisNumAvailableComboBoxes];
        private bool[] thisSubSafetyDriverIsCreated = new bool[thisNumAvailableComboBoxes];
        private bool[] thisSubSafetyDriverIsConnected = new bool[thisNumAvailableComboBoxes];
        /// <summary>
        /// Two columns per available driver; InitUI replaces this with a clone of
        /// SafetyMonitor.availableSubSafetyMonitors.
        /// </summary>
        private string[,] thisAvailableSubSafetyMonitors = new string[thisNumAvailableComboBoxes, 2];
        private PictureBox pictureBox1;
        private Panel isSafePanel;
        public ToolTip toolTip1 = new ToolTip();
        private Label isSafePanelLabel;
        /// <summary>
        /// Timer period in milliseconds.
        /// </summary>
        int showSafetyConditionStatusInterval = 1000;
        /// <summary>
        /// Safe colours are repainted only on every third tick; unsafe rows are repainted on every
        /// tick.
        /// </summary>
        int showSafetyConditionSafeStatusfrequency = 3;
        /// <summary>
        /// Cycles 1, 2, 3, 1…; a tick is a display tick when this equals the frequency, so at 1000
        /// ms that happens every 3 seconds.
        /// </summary>
        int showSafetyConditionSafeStatusCounter = 1;
        /// <summary>
        /// InitializeComponent must run before InitUI, which sets tooltips on designer controls and
        /// adds rows to Controls; the timer starts last so its first tick finds every row already
        /// created.
        /// </summary>
        public SetupDialogForm()
        {
            InitializeComponent();
            // Initialise current values of user settings from the ASCOM Profile
            InitUI();

            // Elapsed fires every showSafetyConditionStatusInterval milliseconds until OK or
            // Cancel disables the timer.
            aTimer = new System.Timers.Timer(showSafetyConditionStatusInterval);
            aTimer.SynchronizingObject = this;
            aTimer.Elapsed += OnTimedEvent;
            aTimer.Enabled = true;
        }

        /// <summary>
        /// The form closes through the button's DialogResult.OK. The selection is committed before
        /// the loop, so stored states still read Connected or Idle even though this form's driver
        /// objects are then disconnected and disposed.
        /// </summary>
        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            if (SafetyMonitor.canEdit)
            {
                // Only in edit mode are the row count and the cloned table written back to
                // SafetyMonitor; in read-only mode nothing is committed.
                SafetyMonitor.numActiveComboBoxes = thisNumActiveComboBoxes;
                SafetyMonitor.selectedSubSafetyMonitors = (string[,])thisSelectedSubSafetyMonitors.Clone();
                for (int i = 0; i < thisNumActiveComboBoxes; i++)
                {
                    if (thisSelectedSubSafetyMonitors[i, 2] == "Connected")
                    {
                        // A connected driver is disconnected before Dispose; rows in any other
                        // state keep their object untouched.
                        thisSubSafetyMonitors[i].Connected = false;
                        thisSubSafetyMonitors[i].Dispose();
                    }
                    if (thisSelectedSubSafetyMonitors[i, 2] == "Idle")
                        thisSubSafetyMonitors[i].Dispose();
                }
            }
			// Applied in both modes; in read-only mode the checkbox is disabled, so it keeps the
			// value InitUI read.
			SafetyMonitor.tl.Enabled = chkTrace.Checked;
            // Disabling first stops further ticks from calling showHubStatus on a closing form.
            aTimer.Enabled = false;
            aTimer.Dispose();
        }

        /// <summary>
        /// Same release of Idle and Connected drivers as OK, but nothing is written back to
        /// SafetyMonitor, so the profile keeps its previous selection.
        /// </summary>
        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            if (SafetyMonitor.canEdit)
            {
                for (int i = 0; i < thisNumActiveComboBoxes; i++)
                {
                    if (thisSelectedSubSafetyMonitors[i, 2] == "Connected")
                    {
                        thisSubSafetyMonitors[i].Connected = false;
                        thisSubSafetyMonitors[i].Dispose();
                    }
                    if (thisSelectedSubSafetyMonitors[i, 2] == "Idle")
                        thisSubSafetyMonitors[i].Dispose();
                }
            }
            aTimer.Enabled = false;
            aTimer.Dispose();
            // Close is explicit here, while OK relies on its DialogResult.
            Close();
        }

        /// <summary>
        /// Opens the site with the system's default handler; any failure is reported in a message
        /// box instead of being thrown.
        /// </summary>
        private void BrowseToAscom(object sender, EventArgs e) // Click on ASCOM logo event handler
        {
            try
            {
                System.Diagnostics.Process.Start("http://ascom-standards.org/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                // Only this error code produces a message; any other Win32Exception is silently
                // ignored.
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }

        /// <summary>
        /// Same launch and error handling as BrowseToAscom, for the second logo.
        /// </summary>
        private void BrowseToDeBelromex(object sender, EventArgs e) // Click on Hub logo event handler
        {
            try
            {
                System.Diagnostics.Process.Start("http://www.debelromex.example/astronomy/astro-software.php");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }

        private void InitUI()
        {
            // Create tooltips on controls.
            toolTip1.AutoPopDelay = 5000;
            toolTip1.InitialDelay = 1000;
            toolTip1.ReshowDelay = 500;
            toolTip1.ShowAlways = true;

            toolTip1.SetToolTip(this.chkTrace, "Enables logging of this driver.");
            toolTip1.SetToolTip(this.isSafePanel, "This panel shows the overall status of the hub and the time left if the Generic UPS SafetyMonitor detects a power failure.");
            toolTip1.SetToolTip(this.isSafePanelLabel, "This panel shows the overall status of the hub and the time left if the Generic UPS SafetyMonitor detects a power failure.");
            toolTip1.SetToolTip(this.okBut, "Accepts the current settings, stores them in the ASCOM profile, and closes this window.");
            toolTip1.SetToolTip(this.cmdCancel, "Rejects the current changes and closes this window.");

            // Cloned so every edit in the dialog stays local until OK commits it.
            thisSelectedSubSafetyMonitors = (string[,])SafetyMonitor.selectedSubSafetyMonitors.Clone();
            thisAvailableSubSafetyMonitors = (string[,])SafetyMonitor.availableSubSafetyMonitors.Clone();
            for (int j = 0; j < thisNumActiveComboBoxes; j++)
            {
                thisSubSafetyDriverIsCreated[j] = false;
                thisSubSafetyDriverIsConnected[j] = false;
            }
            copyright.Text = SafetyMonitor.driverVersionString;

            // The checkbox starts from the current trace setting and can be changed only in edit
            // mode.
            chkTrace.Checked = SafetyMonitor.tl.Enabled;
            chkTrace.Enabled = SafetyMonitor.canEdit;
            bool createComboBox = true;
            if (createComboBox)
            {
                // The row count is the smaller of the slot count and the driver count, e.g. 5
                // slots and 3 drivers give 3 rows.
                IEnumerable<int> minlist = new List<int>() { thisNumAvailableComboBoxes, thisNumAvailableSafetyMonitors };
                thisNumActiveComboBoxes = minlist.Min();
                int k;
                for (int i = 0; i < thisNumActiveComboBoxes; i++)
                {
                    // A per-iteration copy; C# shares one loop variable across a for loop, so
                    // capturing i would give every handler its final value.
                    int icopy = i;
                    ComboBox cb = new ComboBox();        // ComboBox
                    // Rows are 32 px apart starting at y=37, so row 2's combo sits at y=101.
                    cb.Location = new System.Drawing.Point(15, 37 + i * 32);
                    cb.Size = new System.Drawing.Size(200, 28);
                    cb.Enabled = SafetyMonitor.canEdit;
                    cb.SelectedIndexChanged += delegate (object sender, EventArgs args)
                    {
                        selectMe(icopy);
                    };
                    toolTip1.SetToolTip(cb, "Select a SafetyMonitor.");
                    this.Controls.Add(cb);
                    // These names ("comBox", "setBut", "conBut", "isSafeLED" plus row index) are
                    // the keys every Controls.Find call uses; renaming one breaks those lookups.
                    cb.Name = "comBox" + i;
                    Button sb = new Button();         // Setup Button
                    sb.Location = new System.Drawing.Point(220, 33 + i * 32);
                    sb.Size = new System.Drawing.Size(28, 28);
                    sb.BackgroundImage = Hub.Properties.Resources.settings_off;
                    sb.BackgroundImageLayout = ImageLayout.Zoom;
                    sb.UseVisualStyleBackColor = true;
                    // Setup and connect stay disabled until selectMe accepts a driver for the row.
                    sb.Enabled = false;
                    sb.Click += delegate (object sender, EventArgs args)
                    {
                        setupDialogMe(icopy);
                    };
                    toolTip1.SetToolTip(sb, "Click here to set-up this SafetyMonitor.");
                    this.Controls.Add(sb);
                    sb.Name = "setBut" + i;
                    Button cbut = new Button();         // Connect Button
                    cbut.Location = new System.Drawing.Point(252, 33 + i * 32);
                    cbut.Size = new System.Drawing.Size(28, 28);
                    cbut.BackgroundImage = Hub.Properties.Resources.connect_off;
                    cbut.BackgroundImageLayout = ImageLayout.Zoom;
                    cbut.UseVisualStyleBackColor = true;
                    cbut.Enabled = false;
                    cbut.Click += delegate (object sender, EventArgs args)
                    {
                        connectMe(icopy);
                    };
                    toolTip1.SetToolTip(cbut, "Click here to connect to this SafetyMonitor.");
                    this.Controls.Add(cbut);
                    cbut.Name = "conBut" + i;
                    // A plain bordered label serves as the row's LED; showHubStatus sets its
                    // BackColor.
                    Label lab = new Label();         // LED switch
                    lab.Location = new System.Drawing.Point(285, 34 + i * 32);
                    lab.Size = new System.Drawing.Size(13, 27);
                    lab.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
                    lab.Enabled = true;
                    toolTip1.SetToolTip(lab, "This LED shows the status of this SafetyMonitor (fast blinking is UNSAFE).");
                    this.Controls.Add(lab);
                    lab.Name = "isSafeLED" + i;
                }
                // Combos are filled in a second pass because setting SelectedIndex fires selectMe,
                // which looks up every row's combo by name and needs them all to exist.
                for (int i = 0; i < thisNumActiveComboBoxes; i++)
                {
                    // Item 0 is a blank entry meaning no driver, so available entry k sits at
                    // combo index k+1; a match at k=2 selects index 3.
                    k = -1;
                    ((ComboBox)Controls.Find("comBox" + i, true)[0]).Items.Add("");
                    // Stays -1 when the stored driver is not in the available list, leaving the
                    // combo with no item selected.
                    int index = -1;
                    for (int j = 0; j < thisNumAvailableSafetyMonitors; j++)
                    {
                        k++;
                        ((ComboBox)Controls.Find("comBox" + i, true)[0]).Items.Add(thisAvailableSubSafetyMonitors[k, 0]);
                        if (thisAvailableSubSafetyMonitors[k, 0] == thisSelectedSubSafetyMonitors[i, 0])
                        {
                            index = k + 1;
                        }
                    }
                    ((ComboBox)Controls.Find("comBox" + i, true)[0]).SelectedIndex = index;      
                }
            }
        }

        /// <summary>
        /// Maps the combo index to an available-table row by subtracting one, so the blank item
        /// gives -1 and clears the row. A driver already shown in another row's combo is rejected.
        /// </summary>
        private void selectMe(int lb)
        {
            ComboBox cb = (ComboBox)Controls.Find("comBox" + lb, true)[0];
            int j = ((ComboBox)Controls.Find("comBox" + lb, true)[0]).SelectedIndex - 1;
            bool canBeUsed = true;
            for (int i = 0; i < thisNumActiveComboBoxes; i++)
            {
                if (i != lb)
                {
                    if (((ComboBox)Controls.Find("comBox" + i, true)[0]).SelectedIndex != 0)
                    {
                        if (((ComboBox)Controls.Find("comBox" + i, true)[0]).SelectedIndex == cb.SelectedIndex)
                            canBeUsed = false;
                    }
                }
            }
            if (canBeUsed)
            {
                Button sb = (Button)Controls.Find("setBut" + lb, true)[0];
                Button cb2 = (Button)Controls.Find("conBut" + lb, true)[0];
                if (j >= 0)
                {
                    // Picking a different driver clears the state and disables connect; picking
                    // the stored driver keeps its state so it can be restored below.
                    if (thisSelectedSubSafetyMonitors[lb, 0] != thisAvailableSubSafetyMonitors[j, 0])
                    {
                        cb2.BackgroundImage = Hub.Properties.Resources.connect_off;
                        cb2.Enabled = false;
                        thisSelectedSubSafetyMonitors[lb, 2] = "";
                    }
                    try
                    {
                        // In edit mode a new driver object is created from the id; otherwise the
                        // hub's existing object is reused and the state is set to a value that
                        // matches neither branch below, so no connect or reset is triggered.
                        if (SafetyMonitor.canEdit)
                        {
                            thisSubSafetyMonitors[lb] = new DriverAccess.SafetyMonitor(thisAvailableSubSafetyMonitors[j, 0]);
                            thisSelectedSubSafetyMonitors[lb, 0] = thisAvailableSubSafetyMonitors[j, 0]; 
                            thisSelectedSubSafetyMonitors[lb, 1] = thisAvailableSubSafetyMonitors[j, 1];
                        }
                        else
                        {
                            thisSubSafetyMonitors[lb] = SafetyMonitor.subSafetyMonitors[lb];
                            thisSelectedSubSafetyMonitors[lb, 0] = SafetyMonitor.availableSubSafetyMonitors[j, 0];
                            thisSelectedSubSafetyMonitors[lb, 1] = SafetyMonitor.availableSubSafetyMonitors[j, 1];
                            thisSelectedSubSafetyMonitors[lb, 2] = "this text avoids UNSAFE and lost of Connected";
                        }
                        sb.BackgroundImage = Hub.Properties.Resources.settings_o;
                        sb.Enabled = true;
                        // Restores the stored state: Idle re-marks setup as done, and Connected
                        // calls connectMe, which toggles and so connects the row if its driver
                        // reports not connected.
                        if (thisSelectedSubSafetyMonitors[lb, 2] == "Idle")
                        {
                            setSetupDialogCompleted(lb);
                            cb2.Enabled = SafetyMonitor.canEdit;
                        }
                        else if (thisSelectedSubSafetyMonitors[lb, 2] == "Connected")
                        {
                            connectMe(lb);
                            cb2.Enabled = SafetyMonitor.canEdit;
                        }
                    }
                    catch(System.Exception ex)
                    {
                        // Any exception while creating or connecting the driver is shown in full;
                        // the row keeps whatever was set before the failure.
                        MessageBox.Show(ex.ToString());
                    }
                }
                else
                {
                    // Blank choice: all three columns are cleared and both buttons disabled, so OK
                    // and Cancel skip this row.
                    thisSelectedSubSafetyMonitors[lb, 0] = "";
                    thisSelectedSubSafetyMonitors[lb, 1] = "";
                    thisSelectedSubSafetyMonitors[lb, 2] = "";
                    sb.BackgroundImage = Hub.Properties.Resources.settings_off;
                    sb.Enabled = false;
                    cb2.BackgroundImage = Hub.Properties.Resources.connect_off;
                    cb2.Enabled = false;
                }
            }
            else
            {
                // Resetting to the blank item fires selectMe again, which takes the clear branch
                // for this row.
                MessageBox.Show("This driver is already selected!");
                cb.SelectedIndex = 0;
            }
        }

        /// <summary>
        /// Opens the driver's own setup dialog; the row is marked Idle only if the driver is not
        /// connected afterwards, whatever the dialog's result.
        /// </summary>
        private void setupDialogMe(int lb)      
        {
            thisSubSafetyMonitors[lb].SetupDialog();
            if (!thisSubSafetyMonitors[lb].Connected)
                setSetupDialogCompleted(lb);
        }

        /// <summary>
        /// Marks a row as configured: green setup icon, connect enabled in edit mode, and state
        /// Idle, which OK and Cancel use to decide on Dispose.
        /// </summary>
        private void setSetupDialogCompleted(int lb)      
        {
            Button sb = (Button)Controls.Find("setBut" + lb, true)[0];
            Button cb = (Button)Controls.Find("conBut" + lb, true)[0];

            sb.BackgroundImage = Hub.Properties.Resources.settings_g;
            cb.BackgroundImage = Hub.Properties.Resources.connect_o;
            cb.Enabled = SafetyMonitor.canEdit;

            thisSelectedSubSafetyMonitors[lb, 2] = "Idle";
        }

        /// <summary>
        /// First re-derives columns 0 and 1 from the combo text; with no match they keep their old
        /// values. Then toggles the connection.
        /// </summary>
        private void connectMe(int lb)
        {
            ComboBox cb = (ComboBox)Controls.Find("comBox" + lb, true)[0];
            Button sb = (Button)Controls.Find("setBut" + lb, true)[0]; 
            Button cb2 = (Button)Controls.Find("conBut" + lb, true)[0];
            for (int i = 0; i < thisNumAvailableSafetyMonitors; i++)
            {
                if (thisAvailableSubSafetyMonitors[i, 0] == cb.Text)
                {
                    thisSelectedSubSafetyMonitors[lb, 0] = thisAvailableSubSafetyMonitors[i, 0];
                    thisSelectedSubSafetyMonitors[lb, 1] = thisAvailableSubSafetyMonitors[i, 1];
                }
            }
            if (thisSubSafetyMonitors[lb].Connected)
            {
                thisSubSafetyMonitors[lb].Connected = false;
                thisSelectedSubSafetyMonitors[lb, 2] = "Idle";
                // The combo is re-enabled only in edit mode; while connected it stays disabled so
                // the driver cannot be swapped under a live connection.
                cb.Enabled = SafetyMonitor.canEdit;
                cb2.BackgroundImage = Hub.Properties.Resources.connect_o;
                sb.BackgroundImage = Hub.Properties.Resources.settings_g;
            }
            else
            {
                thisSubSafetyMonitors[lb].Connected = true;
                thisSelectedSubSafetyMonitors[lb, 2] = "Connected";
                cb.Enabled = false;
                cb2.BackgroundImage = Hub.Properties.Resources.connect_g;
                sb.BackgroundImage = Hub.Properties.Resources.settings_o;
            }
        }

        /// <summary>
        /// Each tick runs three passes: a gray frame, a black frame for unsafe rows with a 100 ms
        /// pause each, then the final colours. Unsafe rows and an unsafe hub thus flash every tick,
        /// while safe rows refresh only on display ticks.
        /// </summary>
        private void showHubStatus()
        {
			// hubIsSafe is ANDed over connected rows in the last pass; hubIsConnected turns true
			// if any selected row is connected.
			bool hubIsSafe = true;
            bool hubIsConnected = false;
			bool hubIsUnsafe = false;
            string desc = "";
            string state = "";
            for (int i = 0; i < thisNumActiveComboBoxes; i++)
            {
                Label lab = (Label)Controls.Find("isSafeLED" + i, true)[0];
                // Rows with an empty state have no driver to query, and disconnected rows do not
                // count; both are skipped.
                if(thisSelectedSubSafetyMonitors[i,2] != "" && thisSubSafetyMonitors[i].Connected)
                {
                    if (!thisSubSafetyMonitors[i].IsSafe)
						hubIsUnsafe = true;
                    // Example: with the counter at 3 of 3 every connected LED goes gray; at 1 or 2
                    // only unsafe ones do.
                    if (!thisSubSafetyMonitors[i].IsSafe || showSafetyConditionSafeStatusCounter == showSafetyConditionSafeStatusfrequency)
                        lab.BackColor = System.Drawing.Color.LightGray;
                }
            }
			if (hubIsUnsafe || showSafetyConditionSafeStatusCounter == showSafetyConditionSafeStatusfrequency)
                isSafePanel.BackColor = System.Drawing.Color.LightGray;
            // Refresh repaints at once, because the following Sleep blocks the form's thread and
            // the gray frame would otherwise never be drawn.
            Refresh();
            System.Threading.Thread.Sleep(100);
            for (int i = 0; i < thisNumActiveComboBoxes; i++)
            {
                Label lab = (Label)Controls.Find("isSafeLED" + i, true)[0];
                if(thisSelectedSubSafetyMonitors[i,2] != "" && thisSubSafetyMonitors[i].Connected) 
                {
                    if (!thisSubSafetyMonitors[i].IsSafe)
                    {
                        lab.BackColor = System.Drawing.Color.Black;
						hubIsUnsafe = true;
                    }
                }
            }
			// The black frame and its second 100 ms pause happen only when a row is unsafe, so
			// that tick blocks the form for 200 ms.
			if (hubIsUnsafe)
            {
                isSafePanel.BackColor = System.Drawing.Color.Black;
                Refresh();
                System.Threading.Thread.Sleep(100);
            }
            for (int i = 0; i < thisNumActiveComboBoxes; i++)
            {
                Label lab = (Label)Controls.Find("isSafeLED" + i, true)[0];
                // This pass selects rows by combo index above 0 rather than by the state column; a
                // selected but disconnected row shows gray.
                if (((ComboBox)Controls.Find("comBox" + i, true)[0]).SelectedIndex > 0)
                {
					if (thisSubSafetyMonitors[i].Connected)
                    {
                        hubIsConnected = true;
                        hubIsSafe = hubIsSafe && thisSubSafetyMonitors[i].IsSafe;
                        // For a driver with exactly this Name, the text after the first colon of
                        // Description becomes state, e.g. "x:y" gives "y". State is not reset per
                        // row, so once set it stays set for the rest of the loop.
                        if(thisSubSafetyMonitors[i].Name == "Generic UPS driver")
                        {
                            desc = thisSubSafetyMonitors[i].Description;
                            if(desc.IndexOf(":") != -1)
                            {
                                state = desc.Substring(desc.IndexOf(":") + 1);
                            }
                        }
                        // Repaints on a display tick, when the row is unsafe, or when a state text
                        // is present; otherwise the LED keeps its gray or black frame colour.
                        if (showSafetyConditionSafeStatusCounter == showSafetyConditionSafeStatusfrequency || !thisSubSafetyMonitors[i].IsSafe || state != "")
                        {
                            if (thisSubSafetyMonitors[i].IsSafe)
                            {
                                if (thisSubSafetyMonitors[i].Name == "Generic UPS driver")
                                {
                                    if (state != "" )
                                        lab.BackColor = System.Drawing.Color.Orange;
                                    else
                                        lab.BackColor = System.Drawing.Color.Lime;
                                }
                                else
                                    lab.BackColor = System.Drawing.Color.Lime;
                            }
                            else
                                lab.BackColor = System.Drawing.Color.Red;
                        }
                    }
                    else
                        lab.BackColor = System.Drawing.Color.LightGray;
                }
            }
            // Example: hub connected and safe with a state text gives an orange panel showing it;
            // any unsafe row gives red; no connected row gives the default background.
            if (showSafetyConditionSafeStatusCounter == showSafetyConditionSafeStatusfrequency || state != "" || !hubIsSafe)
            {
                if (hubIsConnected)
                {
                    if(hubIsSafe)
                    {
                        if(state != "")
                        {
                            isSafePanel.BackColor = System.Drawing.Color.Orange;
                            isSafePanelLabel.Text = state;
                        }
                        else
                        {
                            isSafePanel.BackColor = System.Drawing.Color.Lime;
                            isSafePanelLabel.Text = "";
                        }
                    }
                    else
                    {
                        // The label text changes here only when a state exists, so an earlier text
                        // can remain on a red panel.
                        if(state != "") isSafePanelLabel.Text = state;
                        isSafePanel.BackColor = System.Drawing.Color.Red;
                    }
                }
                else
                {
                    isSafePanel.BackColor = System.Drawing.Color.Empty;
                }
            }
            // Example: counter 3 equals the frequency, so it wraps to 1; otherwise it steps 1 to 2
            // to 3.
            if (showSafetyConditionSafeStatusCounter < showSafetyConditionSafeStatusfrequency)
                showSafetyConditionSafeStatusCounter++;
            else
                showSafetyConditionSafeStatusCounter = 1;
        }

        /// <summary>
        /// Runs once per interval while aTimer is enabled; OK and Cancel disable it before
        /// disposing it.
        /// </summary>
        private void OnTimedEvent(Object source, System.Timers.ElapsedEventArgs e)
        {
            // With SynchronizingObject set to the form, Elapsed is raised on the form's thread.
            showHubStatus();
        }
    }
}
