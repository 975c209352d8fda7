/*
 * Shows a dialog where the user picks, for each of four ports, which filter-wheel slots are active
 * combinations, and saves the choice to FilterWheel.activeCombos as one '1' or '0' per slot.
 * SetComponents builds one group box per port from the wheel's Names, holding a three-state port
 * checkbox and a row-wrapped checkbox per slot, then setCheckBoxes loads the stored string.
 * Changing a slot box recomputes its port box, and changing a port box sets or clears all of its
 * slots, with internalEvent breaking the loop between the two handlers. OK writes the string back
 * only if some port has a slot selected.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using ASCOM.DeviceInterface;

namespace ASCOM.Rotarion
{
    public partial class FormCombos : Form
    {
        IFilterWheelV2 extFW;
        const int FiltersPerLine = 5;
        /// <summary>
        /// Port-major: the box for slot s of port p is at p * fwSlots + s, and chkFWChanged and
        /// chkRotarionChanged rely on that.
        /// </summary>
        CheckBox[] fwCheckBoxes;
        CheckBox[] rotCheckBoxes;
        int fwSlots;
        int fwLines;
        int fwCols;
        /// <summary>
        /// Set while chkFWChanged updates a port box, so the CheckStateChanged it raises is ignored
        /// by chkRotarionChanged.
        /// </summary>
        bool internalEvent;

        public FormCombos(IFilterWheelV2 fw)
        {
            InitializeComponent();
            SetComponents(fw);
        }

        private void SetComponents(IFilterWheelV2 fw)
        {
            int i, j;
            int frameOffsetX, frameOffsetY;
            // The gap between the outer window and its client area, added back when sizing the
            // form so the group boxes fit inside the client area.
            Rectangle R = this.RectangleToScreen(this.ClientRectangle);
            frameOffsetY = R.Top - this.Top;
            frameOffsetX = this.Width - R.Width;

            string[] names = fw.Names;
            fwSlots = names.Length;
            // Example: 7 slots give (6 / 5) + 1 = 2 lines and 5 columns; 3 slots give 1 line and 3
            // columns.
            fwLines = (fwSlots - 1) / FiltersPerLine + 1;
            fwCols = Math.Min(fwSlots, FiltersPerLine);

            int groupBoxHeight, groupBoxWidth;
            // Example: 2 lines give 18 + 5 + 60 = 83; 5 columns give 10 + 50 + 720 = 780, the
            // extra column holding the port checkbox.
            groupBoxHeight = 18 + 5 * (fwLines - 1) + 30 * fwLines;
            groupBoxWidth = 10 + 10*fwCols + 120*(fwCols + 1);

            fwCheckBoxes = new CheckBox[fwSlots * 4];
            rotCheckBoxes = new CheckBox[4];

            int fwChkIndex = 0;
            for (i = 0; i < 4; i++)
            {
                GroupBox gBox = new GroupBox();
                gBox.Top = 10 + (groupBoxHeight + 5)*i;
                gBox.Left = 20;
                gBox.Width = groupBoxWidth;
                gBox.Height = groupBoxHeight;
                gBox.Text = "Port " + (i + 1);
                gBox.Font = new Font(gBox.Font, FontStyle.Bold);

                CheckBox rotChk = new CheckBox();
                rotChk.Top = 15;
                rotChk.Left = 5;
                rotChk.Text = FilterWheel.slotName[i];
                rotChk.Font = new Font(rotChk.Font, FontStyle.Bold);
                rotChk.ThreeState = true;
                rotChk.Visible = true;
                rotChk.CheckStateChanged += chkRotarionChanged;
                rotChk.Tag = i;
                rotCheckBoxes[i] = rotChk;
                gBox.Controls.Add(rotChk);

                for (j = 0; j < fwLines; j++)
                {
                    for (int k = 0; k < fwCols; k++)
                    {
                        // One-based slot number; on a partial last line (7 slots, j = 1, k = 2
                        // gives 8) the row stops early.
                        int index = j*fwCols + k + 1;
                        if (index > fwSlots)
                            break;
                        CheckBox chk = new CheckBox();
                        chk.Top = 15 + j*35;
                        chk.Left = 5 + (k + 1)*130;
                        chk.Font = new Font(rotChk.Font, FontStyle.Regular);
                        chk.Width = 120;
                        chk.Text = names[index - 1];
                        chk.CheckedChanged += chkFWChanged;
                        // Global position in fwCheckBoxes, divided by fwSlots later to find the
                        // port (with 7 slots, tag 10 is port 1).
                        chk.Tag = fwChkIndex;
                        gBox.Controls.Add(chk);
                        fwCheckBoxes[fwChkIndex++] = chk;
                    }
                }
                this.Controls.Add(gBox);
            }

            this.Width = 40 + groupBoxWidth + frameOffsetX;
            this.Height = 20 + (groupBoxHeight + 5)*4 + frameOffsetY + 10;
            this.Height += btnOk.Height + 10;
            setCheckBoxes();
        }

        void chkFWChanged(object sender, EventArgs e)
        {
            int checks;
            int portIndex = ((int)((CheckBox) sender).Tag)/fwSlots;
            internalEvent = true;
            checks = 0;
            for (int i = 0; i < fwSlots; i++)
            {
                if (fwCheckBoxes[i + portIndex*fwSlots].Checked)
                    ++checks;
            }
            // No slots checked leaves the port Unchecked, all checked makes it Checked, and a mix
            // shows Indeterminate.
            if (checks == 0)
                rotCheckBoxes[portIndex].CheckState = CheckState.Unchecked;
            else if (checks == fwSlots)
                rotCheckBoxes[portIndex].CheckState = CheckState.Checked;
            else
            {
                rotCheckBoxes[portIndex].CheckState = CheckState.Indeterminate;
            }
            internalEvent = false;
        }

        void chkRotarionChanged(object sender, EventArgs e)
        {
            CheckBox src = (CheckBox) sender;
            // Skips changes made by chkFWChanged; without this the port box would overwrite the
            // slot the user just clicked.
            if (internalEvent)
                return;

            int portIndex;
            CheckState state;
            portIndex = (int) src.Tag;
            state = src.CheckState;
            switch (state)
            {
                case CheckState.Checked:
                    // Each slot change runs chkFWChanged, which may briefly show Indeterminate
                    // before the last slot settles the port at Checked.
                    for (int i = 0; i < fwSlots; i++)
                    {
                        fwCheckBoxes[i + portIndex * fwSlots].Checked = true;
                    }
                    break;
                case CheckState.Unchecked:
                    for (int i = 0; i < fwSlots; i++)
                    {
                        fwCheckBoxes[i + portIndex * fwSlots].Checked = false;
                    }
                    break;
                case CheckState.Indeterminate:
                    // A user click that cycles to Indeterminate becomes Unchecked; that change
                    // re-enters this handler and clears every slot of the port.
                    src.CheckState = CheckState.Unchecked;
                    break;
            }
        }

        private void setCheckBoxes()
        {
            int index = 0;
            int i, j, k;
            for (i = 0; i < 4; i++)
            {
                for (j = 0; j < fwLines; j++)
                {
                    for (k = 0; k < fwCols; k++)
                    {
                        // Walks the slots in the same order SetComponents created them, so index
                        // lines up with fwCheckBoxes.
                        if (j*fwCols + k + 1 > fwSlots)
                            break;
                        // Any character other than '0' counts as active, and slots past the end of
                        // the stored string default to checked.
                        if (FilterWheel.activeCombos.Length > index)
                            fwCheckBoxes[index].Checked = FilterWheel.activeCombos[index] != '0';
                        else
                            fwCheckBoxes[index].Checked = true;
                        index++;
                    }
                }
            }
        }

        private void updateNewCombos()
        {
            int i, j, k;
            string newActive = "";
            int index = 0;
            for (i = 0; i < 4; i++)
            {
                for (j = 0; j < fwLines; j++)
                {
                    for (k = 0; k < fwCols; k++)
                    {
                        if (j*fwCols + k + 1 > fwSlots)
                            break;
                        // Produces 4 * fwSlots characters, port by port in slot order, the same
                        // layout setCheckBoxes reads.
                        newActive += fwCheckBoxes[index++].Checked ? "1" : "0";
                    }
                }
            }
            FilterWheel.activeCombos = newActive;
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            bool valid = false;
            for (int i = 0; i < 4; i++)
            {
                // A port that is not Unchecked has at least one slot checked.
                if (rotCheckBoxes[i].CheckState != CheckState.Unchecked)
                {
                    valid = true;
                    break;
                }
            }
            if (!valid)
            {
                MessageBox.Show("Please select at least one combination", "Cannot be empty");
                // Overrides the OK result set on btnOk, so the dialog stays open and the stored
                // combinations are left unchanged.
                this.DialogResult = DialogResult.None;
                return;
            }
            updateNewCombos();
        }
    }
}
