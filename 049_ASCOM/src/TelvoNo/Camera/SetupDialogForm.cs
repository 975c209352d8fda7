/*
 * Lets the user pick the camera, output mode and conversion gain, writing them into static fields
 * of CameraHardware only when OK is pressed, and switches the trace logger passed in.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM.TelvoNo.CameraSDK;
using ASCOM.Utilities;

namespace ASCOM.TelvoNo.Camera
{
    /// <summary>
    /// Setup dialog: the camera (from the supported cameras attached), output mode, conversion gain and the trace
    /// flag, which OK leaves in the hardware class for it to save. With no camera chosen the stored one stays.
    /// </summary>
    [ComVisible(false)]
    public class SetupDialogForm : Form
    {
        /// <summary>
        /// The logger given by the caller. Its Enabled flag is read into the check box and written
        /// back on OK.
        /// </summary>
        private readonly TraceLogger tl;
        private ComboBox comboBoxCamera, comboBoxOutputMode, comboBoxConversionGain;
        private CheckBox chkTrace;
        private Button cmdOK, cmdCancel;

        public SetupDialogForm(TraceLogger tl)
        {
            this.tl = tl;
            InitializeComponent();
            // Enumerated only when the form opens, so a camera attached later appears only after
            // the dialog is reopened.
            CameraDeviceInfo[] cameras = CameraHardware.EnumerateConnectedDevices().ToArray();
            comboBoxCamera.Items.AddRange(cameras);
            // The stored device id wins. If no listed camera has it, the first with the stored
            // model name is chosen, and if neither matches, nothing is selected.
            comboBoxCamera.SelectedItem = cameras.FirstOrDefault(c => c.Id == CameraHardware.cameraDeviceId)
                ?? cameras.FirstOrDefault(c => c.ModelName == CameraHardware.cameraModelName);
            comboBoxOutputMode.Items.AddRange(Enum.GetNames(typeof(CameraOutputMode)));
            comboBoxOutputMode.SelectedItem = CameraHardware.cameraOutputMode.ToString();
            comboBoxConversionGain.Items.AddRange(Enum.GetNames(typeof(ConversionGainMode)));
            comboBoxConversionGain.SelectedItem = CameraHardware.conversionGainMode.ToString();
            chkTrace.Checked = tl.Enabled;
        }

        private void cmdOK_Click(object sender, EventArgs e)
        {
            if (comboBoxCamera.SelectedItem is CameraDeviceInfo camera)
            {
                CameraHardware.cameraDeviceId = camera.Id;
                CameraHardware.cameraModelName = camera.ModelName;
            }
            // Both combo boxes hold the enum's own names, filled and selected in the constructor,
            // so Enum.Parse maps the chosen text straight back to its value.
            CameraHardware.cameraOutputMode = (CameraOutputMode)Enum.Parse(typeof(CameraOutputMode), (string)comboBoxOutputMode.SelectedItem);
            CameraHardware.conversionGainMode = (ConversionGainMode)Enum.Parse(typeof(ConversionGainMode), (string)comboBoxConversionGain.SelectedItem);
            tl.Enabled = chkTrace.Checked;
            DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// cmdOK has no DialogResult of its own, so the form closes only after cmdOK_Click sets
        /// one. cmdCancel closes through its DialogResult without touching any setting.
        /// </summary>
        private void InitializeComponent()
        {
            comboBoxCamera = new ComboBox { Name = "comboBoxCamera", DropDownStyle = ComboBoxStyle.DropDownList, Location = new System.Drawing.Point(110, 12), Size = new System.Drawing.Size(200, 21) };
            comboBoxOutputMode = new ComboBox { Name = "comboBoxOutputMode", DropDownStyle = ComboBoxStyle.DropDownList, Location = new System.Drawing.Point(110, 40), Size = new System.Drawing.Size(100, 21) };
            comboBoxConversionGain = new ComboBox { Name = "comboBoxConversionGain", DropDownStyle = ComboBoxStyle.DropDownList, Location = new System.Drawing.Point(110, 68), Size = new System.Drawing.Size(100, 21) };
            chkTrace = new CheckBox { Name = "chkTrace", Text = "Trace on", Location = new System.Drawing.Point(110, 96), AutoSize = true };
            cmdOK = new Button { Name = "cmdOK", Text = "OK", Location = new System.Drawing.Point(154, 126), Size = new System.Drawing.Size(75, 23) };
            cmdOK.Click += cmdOK_Click;
            cmdCancel = new Button { Name = "cmdCancel", Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new System.Drawing.Point(235, 126), Size = new System.Drawing.Size(75, 23) };
            Controls.AddRange(new Control[] {
                new Label { Text = "Camera", Location = new System.Drawing.Point(12, 15), AutoSize = true },
                new Label { Text = "Output mode", Location = new System.Drawing.Point(12, 43), AutoSize = true },
                new Label { Text = "Conversion gain", Location = new System.Drawing.Point(12, 71), AutoSize = true },
                comboBoxCamera, comboBoxOutputMode, comboBoxConversionGain, chkTrace, cmdOK, cmdCancel });
            AcceptButton = cmdOK;
            CancelButton = cmdCancel;
            ClientSize = new System.Drawing.Size(322, 161);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            Name = "SetupDialogForm";
            Text = "Garnenor AutoguideCamera Setup";
        }
    }
}
