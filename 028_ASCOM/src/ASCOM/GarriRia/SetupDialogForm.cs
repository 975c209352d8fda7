/*
 * Builds the dialog in code and preloads its controls from the static Focuser2.setupData and the
 * scanned focuser list. On OK it copies the chosen focuser's identity and the control values back
 * into setupData. The combo box items and the infos array stay in the same order, since the
 * selected index is used to read the info back.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using ASCOM.Utilities;
using Zaldelio.SDK;

namespace ASCOM.GarriRia
{
    /// <summary>
    /// The driver's setup dialog: which of the scanned focusers to use, the fine and coarse steps,
    /// the target position, and whether the board sensor stands for the ambient temperature. OK puts
    /// the choices into Focuser2.setupData; the driver writes the Profile however the dialog closes.
    /// </summary>
    [ComVisible(false)]					// Form not registered for COM!
    public class SetupDialogForm : Form
    {
        /// <summary>
        /// The dialog writes every field except magic and remark, which it leaves unchanged.
        /// </summary>
        public struct SetupData
        {
            public string productModel;
            public string friendlyName;
            public string serialNumber;
            public string magic;
            public string remark;
            public int fineStep;
            public int coarseStep;
            public int targetPosition;
            public bool boardToAmbient;
        }

        private AOFocuserWrapper.AOFocuserInfo[] focuserInfos;
        private TraceLogger tl;
        private ComboBox comboBoxFocuser = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 260 };
        private NumericUpDown numericUpDownFineStep = new NumericUpDown { Minimum = 1, Maximum = int.MaxValue };
        private NumericUpDown numericUpDownCoarseStep = new NumericUpDown { Minimum = 1, Maximum = int.MaxValue };
        private NumericUpDown numericUpDownTargetPosition = new NumericUpDown { Minimum = 0, Maximum = int.MaxValue };
        private CheckBox chkBoardToAmbient = new CheckBox { Text = "Board temperature as ambient", AutoSize = true };
        private CheckBox chkTrace = new CheckBox { Text = "Trace on" };

        public SetupDialogForm(Focuser2 drv, ref AOFocuserWrapper f, ref AOFocuserWrapper.AOFocuserInfo[] infos, int index, bool connected, TraceLogger tl)
        {
            focuserInfos = infos;
            this.tl = tl;
            InitializeComponent();

            foreach (AOFocuserWrapper.AOFocuserInfo info in infos)
                comboBoxFocuser.Items.Add(info.productModel + " " + info.serialNumber + " (" + info.friendlyName + ")");
            // An index outside the list makes SelectedIndex throw ArgumentOutOfRangeException.
            comboBoxFocuser.SelectedIndex = index;
            // The focuser in use cannot be changed while it is connected.
            comboBoxFocuser.Enabled = !connected;
            // The values are clamped because a Value below the control's Minimum throws; a stored
            // 0 shows as 1 and is saved as 1 on OK.
            numericUpDownFineStep.Value = Math.Max(1, Focuser2.setupData.fineStep);
            numericUpDownCoarseStep.Value = Math.Max(1, Focuser2.setupData.coarseStep);
            numericUpDownTargetPosition.Value = Math.Max(0, Focuser2.setupData.targetPosition);
            chkBoardToAmbient.Checked = Focuser2.setupData.boardToAmbient;
            chkTrace.Checked = tl.Enabled;
        }

        /// <summary>
        /// Fills a two-column table row by row: the logo beside an empty label, each label beside
        /// its control, then an empty label beside the buttons. The two empty strings give the
        /// checkboxes a blank label cell.
        /// </summary>
        private void InitializeComponent()
        {
            Text = "Zaldelio Focuser Setup";
            Icon = Properties.Resources.DefaultIcon;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;

            var cmdOK = new Button { Text = "OK", DialogResult = DialogResult.OK };
            var cmdCancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            cmdOK.Click += cmdOK_Click;
            AcceptButton = cmdOK;
            CancelButton = cmdCancel;

            var table = new TableLayoutPanel { ColumnCount = 2, AutoSize = true, Padding = new Padding(10) };
            table.Controls.Add(new PictureBox { Image = Properties.Resources.Zaldelio_logo_48px, SizeMode = PictureBoxSizeMode.AutoSize });
            table.Controls.Add(new Label());
            string[] labels = { "Focuser", "Fine step", "Coarse step", "Target position", "", "" };
            Control[] controls = { comboBoxFocuser, numericUpDownFineStep, numericUpDownCoarseStep, numericUpDownTargetPosition, chkBoardToAmbient, chkTrace };
            for (int i = 0; i < labels.Length; i++)
            {
                table.Controls.Add(new Label { Text = labels[i], AutoSize = true, Anchor = AnchorStyles.Left });
                table.Controls.Add(controls[i]);
            }
            var buttons = new FlowLayoutPanel { AutoSize = true };
            buttons.Controls.AddRange(new Control[] { cmdOK, cmdCancel });
            table.Controls.Add(new Label());
            table.Controls.Add(buttons);
            Controls.Add(table);
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            AOFocuserWrapper.AOFocuserInfo info = focuserInfos[comboBoxFocuser.SelectedIndex];
            Focuser2.setupData.productModel = info.productModel;
            Focuser2.setupData.serialNumber = info.serialNumber;
            Focuser2.setupData.friendlyName = info.friendlyName;
            // The controls' Maximum is int.MaxValue, so these casts to int cannot overflow.
            Focuser2.setupData.fineStep = (int)numericUpDownFineStep.Value;
            Focuser2.setupData.coarseStep = (int)numericUpDownCoarseStep.Value;
            Focuser2.setupData.targetPosition = (int)numericUpDownTargetPosition.Value;
            Focuser2.setupData.boardToAmbient = chkBoardToAmbient.Checked;
            // Tracing switches on the shared logger at once, but only when OK is pressed.
            tl.Enabled = chkTrace.Checked;
        }
    }
}
