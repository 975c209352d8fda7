using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM.DeviceInterface;
using ASCOM.VELVETOR;

namespace ASCOM.TORVIRA
{
    /// <summary>
    /// The camera driver that this version's setup dialog belongs to: 061's driver (ASCOM.PELSAVEL.Camera),
    /// with its Profile entry, state and camera library, showing this version's dialog as its setup.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    public class Camera : ASCOM.PELSAVEL.Camera, ICameraV3
    {
        public new void SetupDialog()
        {
            using (SetupDialogForm F = new SetupDialogForm())
            {
                Log.LogMessage("SetupDialog", "init properties");
                if (F.ScanNORRETIADevices() > 0)
                {
                    F.showFWInfo();
                    if (F.ShowDialog() == DialogResult.OK)
                    {
                        // As in 061: the dialog keeps one bin mode for both axes; then the Profile is written.
                        BinX = (short)Common.curbinmode;
                        BinY = (short)Common.curbinmode;
                        WriteProfile();
                    }
                }
                else
                {
                    MessageBox.Show("Not found NORRETIA cameras, Please make sure camera is connected properly.");
                }
            }
            Log.LogMessage("SetupDialog", "done");
        }
    }
}
