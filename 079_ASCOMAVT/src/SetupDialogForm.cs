/*
 * Setup dialog that shows the folder holding the assembly that defines Camera and closes when OK
 * is clicked. A click or double-click on the ASCOM logo opens the ASCOM web site.
 */
using System;
using System.Windows.Forms;
using ASCOM.Utilities;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.InteropServices;
using System.IO;
using ASCOM;
using System.ComponentModel;

namespace ASCOM.AVT
{
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {
        public SetupDialogForm()
        {
            InitializeComponent();
        // show driver path and assembly path
        string assemblyPath = Assembly.GetAssembly(typeof(Camera)).Location;
        // GetDirectoryName removes the file name, so the label shows only the folder.
        string driverPath = Path.GetDirectoryName(assemblyPath);
        PathLabel.Text = driverPath;
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            Close();
        }

       

        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            Close();
        }

        

        private void BrowseToAscom(object sender, EventArgs e) // Click on ASCOM logo event handler
        {
            try
            {
                // Process.Start with a web address leaves it to the shell to open it with the
                // default handler.
                System.Diagnostics.Process.Start("http://ascom-standards.org/");
            }
            catch (Win32Exception noBrowser)
            {
                // A Win32Exception shows a message only for this one ErrorCode; any other
                // Win32Exception ends here without a message.
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                // Any other failure is shown to the user as a message box.
                MessageBox.Show(other.Message);
            }
        }

        
    }
}
