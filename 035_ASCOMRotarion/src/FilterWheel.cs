using System.Collections.Generic;
using System.Windows.Forms;
using ASCOM.Utilities;

namespace ASCOM.Rotarion
{
    /// <summary>
    /// The Rotarion filter wheel driver, of which the project holds only the combinations dialog (FormCombos):
    /// this holds what that dialog and the test program call. A position is an active combination of a Rotarion
    /// port with a filter of the external filter wheel, port by port; with no external wheel the positions are
    /// the 4 ports. The Rotarion's own link to its port switch is not in the project, so the position reached is
    /// kept here.
    /// </summary>
    public class FilterWheel
    {
        const string driverID = "ASCOM.Rotarion.FilterWheel";
        public static string[] slotName = { "Port 1", "Port 2", "Port 3", "Port 4" };
        // One character per port and external filter, port by port, as FormCombos writes it.
        public static string activeCombos = "";
        Profile profile = new Profile { DeviceType = "FilterWheel" };
        string extID;
        DriverAccess.FilterWheel extFW;
        bool connected;
        short position;

        public FilterWheel()
        {
            extID = profile.GetValue(driverID, "ExtFilterWheel", "", "");
            activeCombos = profile.GetValue(driverID, "ActiveCombos", "", "");
        }

        /// <summary>
        /// Picks the external filter wheel, then the active combinations of ports and its filters.
        /// </summary>
        public void SetupDialog()
        {
            using (Chooser chooser = new Chooser { DeviceType = "FilterWheel" })
                extID = chooser.Choose(extID);
            profile.WriteValue(driverID, "ExtFilterWheel", extID);
            if (extID == "")
                return;
            DriverAccess.FilterWheel fw = new DriverAccess.FilterWheel(extID);
            fw.Connected = true;
            using (FormCombos form = new FormCombos(fw))
            {
                if (form.ShowDialog() == DialogResult.OK)
                    profile.WriteValue(driverID, "ActiveCombos", activeCombos);
            }
            fw.Connected = false;
        }

        public bool Connected
        {
            get { return connected; }
            set
            {
                if (value && !connected && extID != "")
                {
                    extFW = new DriverAccess.FilterWheel(extID);
                    extFW.Connected = true;
                }
                else if (!value && extFW != null)
                {
                    extFW.Connected = false;
                    extFW = null;
                }
                connected = value;
            }
        }

        /// <summary>
        /// -1 while the external wheel moves.
        /// </summary>
        public short Position
        {
            get { return extFW != null && extFW.Position == -1 ? (short) -1 : position; }
            set
            {
                List<short> filters = ActiveFilters();
                if (value < 0 || value >= filters.Count)
                    throw new InvalidValueException("Position", value.ToString(), "0", (filters.Count - 1).ToString());
                if (extFW != null)
                    extFW.Position = filters[value];
                position = value;
            }
        }

        // The external filter of each position (-1 with no external wheel). As in FormCombos, a missing
        // character leaves its combination on and any character but '0' is on.
        List<short> ActiveFilters()
        {
            List<short> filters = new List<short>();
            int slots = extFW == null ? 0 : extFW.Names.Length;
            for (int i = 0; i < 4; i++)
            {
                if (extFW == null)
                    filters.Add(-1);
                for (short j = 0; j < slots; j++)
                {
                    if (activeCombos.Length <= i*slots + j || activeCombos[i*slots + j] != '0')
                        filters.Add(j);
                }
            }
            return filters;
        }
    }
}
