/*
 * The constructor fills the label and list from the saved settings. Choose replaces the label's id
 * with the chooser's pick. Only the OK handler copies both back and saves them, so Cancel drops
 * any change.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.LORMELOR.APP
{
    /// <summary>
    /// Setup dialog: the main camera's driver, picked through the ASCOM chooser, and the guider model; OK saves both to
    /// the settings.
    /// </summary>
    [ComVisible(false)]
    public class SetupDialogForm : Form
    {
        private Label lblMainDriverId;
        private ComboBox comboBoxModel;
        private Button cmdChoose, cmdOK, cmdCancel;

        public SetupDialogForm()
        {
            InitializeComponent();
            lblMainDriverId.Text = Settings.Default.MainDriverId;
            comboBoxModel.SelectedItem = Settings.Default.Model;
        }

        private void cmdChoose_Click(object sender, EventArgs e)
        {
            // The current id is passed in so the chooser opens on it, and the label then shows
            // whatever it returns.
            lblMainDriverId.Text = DriverAccess.Camera.Choose(lblMainDriverId.Text);
        }

        private void cmdOK_Click(object sender, EventArgs e)
        {
            Settings.Default.MainDriverId = lblMainDriverId.Text;
            Settings.Default.Model = (string)comboBoxModel.SelectedItem;
            Settings.Default.Save();
        }

        private void InitializeComponent()
        {
            lblMainDriverId = new Label { Name = "lblMainDriverId", Location = new System.Drawing.Point(100, 15), Size = new System.Drawing.Size(220, 20) };
            cmdChoose = new Button { Name = "cmdChoose", Text = "Choose...", Location = new System.Drawing.Point(325, 10), Size = new System.Drawing.Size(75, 23) };
            cmdChoose.Click += cmdChoose_Click;
            comboBoxModel = new ComboBox { Name = "comboBoxModel", DropDownStyle = ComboBoxStyle.DropDownList, Location = new System.Drawing.Point(100, 45), Size = new System.Drawing.Size(80, 21) };
            comboBoxModel.Items.AddRange(new object[] { "MG2", "MG3" });
            cmdOK = new Button { Name = "cmdOK", Text = "OK", DialogResult = DialogResult.OK, Location = new System.Drawing.Point(244, 80), Size = new System.Drawing.Size(75, 23) };
            cmdOK.Click += cmdOK_Click;
            cmdCancel = new Button { Name = "cmdCancel", Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new System.Drawing.Point(325, 80), Size = new System.Drawing.Size(75, 23) };
            Controls.AddRange(new Control[] { new Label { Text = "Main camera", Location = new System.Drawing.Point(12, 15), AutoSize = true }, lblMainDriverId, cmdChoose,
                new Label { Text = "Guider", Location = new System.Drawing.Point(12, 48), AutoSize = true }, comboBoxModel, cmdOK, cmdCancel });
            AcceptButton = cmdOK;
            CancelButton = cmdCancel;
            ClientSize = new System.Drawing.Size(412, 115);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            Name = "SetupDialogForm";
            Text = "LORMELOR.APP Setup";
        }
    }
}
