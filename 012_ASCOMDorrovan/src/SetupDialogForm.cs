/*
 * Builds a two-column table of labels and controls filled from DorrovanMount's static settings,
 * and writes every control's value back into those settings when OK is clicked. Row, Check and
 * Number add their controls to the table in call order, so the constructor's order is the order on
 * screen. The port list is filled when the form loads and again whenever "Show all ports" changes.
 * Cancel closes without calling Save, so the settings stay as they were.
 */
using System;
using System.Windows.Forms;

namespace ASCOM.Dorrovan
{
    /// <summary>
    /// The mount's setup dialog: the port (the ports where a mount answers, or every port with "Show all ports";
    /// a name can also be typed), trace, GPS, hand control window, PEC playback, minimal mode, track mode, site
    /// and optics. OK puts them into the mount's settings, which DorrovanMount.SetupDialog then saves.
    /// </summary>
    internal class SetupDialogForm : Form
    {
        /// <summary>
        /// With two columns the table places each added control in the next free cell, so every row
        /// must add exactly two controls; one missing control shifts every later row.
        /// </summary>
        private readonly TableLayoutPanel table = new TableLayoutPanel { ColumnCount = 2, AutoSize = true, Dock = DockStyle.Fill };
        private readonly ComboBox port, trackMode;
        private readonly CheckBox allPorts, trace, gps, showHc, hcOnTop, pec, minimal;
        private readonly NumericUpDown latitude, longitude, elevation, aperture, focalLength, obstruction;

        internal SetupDialogForm()
        {
            Text = "Dorrovan Setup";
            Icon = Properties.Resources.DefaultIcon;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
            port = Row("Port", new ComboBox { Name = "port", Width = 160, Text = DorrovanMount.commPort });
            allPorts = Check("Show all ports", DorrovanMount.showAllPorts);
            allPorts.CheckedChanged += (s, e) => ListPorts();
            trace = Check("Trace", DorrovanMount.traceEnabled);
            gps = Check("Has GPS", DorrovanMount.hasGps);
            showHc = Check("Show hand control", DorrovanMount.showHc);
            hcOnTop = Check("Hand control on top", DorrovanMount.hcOnTop);
            pec = Check("PEC playback on connect", DorrovanMount.enablePEC);
            minimal = Check("Minimal mode", DorrovanMount.minimalMode);
            trackMode = Row("Track mode", new ComboBox { Name = "trackMode", DropDownStyle = ComboBoxStyle.DropDownList });
            foreach (object mode in Enum.GetValues(typeof(E_TRACK_MODE))) trackMode.Items.Add(mode);
            trackMode.SelectedItem = DorrovanMount.trackMode;
            latitude = Number("Latitude (deg)", -90, 90, 4, (decimal)DorrovanMount.siteLatitude);
            longitude = Number("Longitude (deg, East +)", -180, 180, 4, (decimal)DorrovanMount.siteLongitude);
            elevation = Number("Elevation (m)", -300, 10000, 0, (decimal)DorrovanMount.siteElevation);
            aperture = Number("Aperture (mm)", 0, 10000, 0, DorrovanMount.apertureDiameter);
            focalLength = Number("Focal length (mm)", 0, 100000, 0, DorrovanMount.focalLength);
            obstruction = Number("Obstruction (mm)", 0, 10000, 0, DorrovanMount.obstructionDiameter);
            var ok = Row(null, new Button { Name = "ok", Text = "OK", DialogResult = DialogResult.OK });
            // Save runs on Click, before the form closes with DialogResult.OK; Enter reaches it
            // too, because AcceptButton clicks this button.
            ok.Click += (s, e) => Save();
            CancelButton = Row(null, new Button { Name = "cancel", Text = "Cancel", DialogResult = DialogResult.Cancel });
            AcceptButton = ok;
            Controls.Add(table);
            Load += (s, e) => ListPorts();
        }

        private T Row<T>(string label, T control) where T : Control
        {
            // With a null label only the control is added, taking one cell, so OK and Cancel share
            // the last row.
            if (label != null) table.Controls.Add(new Label { Text = label, AutoSize = true, Anchor = AnchorStyles.Left });
            table.Controls.Add(control);
            return control;
        }

        private CheckBox Check(string text, bool value)
        {
            // This empty label fills the first column so the check box lands in the second column.
            table.Controls.Add(new Label());
            return Row(null, new CheckBox { Name = text, Text = text, Checked = value, AutoSize = true });
        }

        private NumericUpDown Number(string label, decimal min, decimal max, int decimals, decimal value)
        {
            // Minimum and Maximum are set before Value, and the value is clamped first, because
            // NumericUpDown rejects a Value outside its range. For example, a stored latitude of
            // 95 shows as 90.
            return Row(label, new NumericUpDown { Name = label, Minimum = min, Maximum = max, DecimalPlaces = decimals, Value = Math.Max(min, Math.Min(max, value)) });
        }

        private void ListPorts()
        {
            // The text is saved and put back so a typed or saved port name survives refilling the
            // list, even if that port is not in it.
            string text = port.Text;
            port.Items.Clear();
            port.Items.AddRange(DorrovanMount.DorrovanComPorts(allPorts.Checked));
            port.Text = text;
        }

        private void Save()
        {
            // Trim drops spaces around a typed port name.
            DorrovanMount.commPort = port.Text.Trim();
            DorrovanMount.showAllPorts = allPorts.Checked;
            // Trace is switched on or off at once on the shared logger, as well as in the setting.
            Log.trace.Enabled = DorrovanMount.traceEnabled = trace.Checked;
            DorrovanMount.hasGps = gps.Checked;
            DorrovanMount.showHc = showHc.Checked;
            DorrovanMount.hcOnTop = hcOnTop.Checked;
            DorrovanMount.enablePEC = pec.Checked;
            DorrovanMount.minimalMode = minimal.Checked;
            DorrovanMount.trackMode = (E_TRACK_MODE)trackMode.SelectedItem;
            // Site values are kept as double, while the optics values further down stay decimal.
            DorrovanMount.siteLatitude = (double)latitude.Value;
            DorrovanMount.siteLongitude = (double)longitude.Value;
            DorrovanMount.siteElevation = (double)elevation.Value;
            DorrovanMount.apertureDiameter = aperture.Value;
            DorrovanMount.focalLength = focalLength.Value;
            DorrovanMount.obstructionDiameter = obstruction.Value;
        }
    }
}
