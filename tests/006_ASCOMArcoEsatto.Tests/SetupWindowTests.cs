/*
 * Drives the MultiTab setup window through User steps while a driver's SetupDialog, or a direct
 * ShowDialog, holds it open, then checks what the window showed and what it stored. Each test
 * registers its window actions with User.On before the call that opens the window. That call
 * returns only after the window closes, and the steps run meanwhile from User's timer in the
 * window's own loop. The port test runs inside two Box scopes, one for Box.Primary and one for
 * Box.Secondary; the other tests use one.
 */
using System.Linq;
using System.Windows.Forms;
using ASCOM.ArcoEsatto;
using ASCOM.ArcoEsatto.Properties;
using MaterialSkin.Controls;
using Xunit;

// 006's MultiTab, opened as the drivers' SetupDialog opens it.
public class SetupWindowTests
{
    /// <summary>
    /// The window opened through Focuser.SetupDialog writes only COMport, and the one opened with
    /// MultiTab(true) writes only COMportSecondary; neither changes the other's value.
    /// </summary>
    [Fact]
    public void ChoosesAndSavesThePortOfEachDevice()
    {
        using (new Box())
        using (new Box(Box.Secondary))
        {
            // Both settings start empty, so the asserts can tell which window wrote which value
            // and that the other stayed "".
            Settings.Default.COMport = Settings.Default.COMportSecondary = "";
            string[] listed = null;
            // Starts true, so Assert.False(locked) fails if the step never ran.
            bool locked = true;
            using (var user = new User())
            {
                user.On<MultiTab>(f =>
                {
                    var ports = User.Find<MaterialComboBox>(f, "cbSerial");
                    // Items are read after Reload is clicked, so the list holds the ports present
                    // at that moment.
                    User.Find<MaterialButton>(f, "btnReloadSerial").PerformClick();
                    listed = ports.Items.Cast<string>().ToArray();
                    locked = !ports.Enabled;
                    // FindString matches the start of an item; the asserts below take each item's
                    // text before its first space as the port name.
                    ports.SelectedIndex = ports.FindString(Box.Primary);
                    User.Find<MaterialButton>(f, "btnSetSerial").PerformClick();
                });
                // Returns only once the window has closed; the step registered above runs
                // meanwhile.
                new Focuser().SetupDialog();
            }
            Assert.False(locked);
            Assert.Contains(Box.Primary, listed.Select(p => p.Split(' ')[0]));   // the ports Mono lists (other tests add theirs meanwhile)
            Assert.Equal(Box.Primary, Settings.Default.COMport);
            Assert.Equal("", Settings.Default.COMportSecondary);

            using (var user = new User())                     // the secondary device's window, its own setting
            {
                user.On<MultiTab>(f =>
                {
                    var ports = User.Find<MaterialComboBox>(f, "cbSerial");
                    ports.SelectedIndex = ports.FindString(Box.Secondary);
                    User.Find<MaterialButton>(f, "btnSetSerial").PerformClick();
                });
                // Opened directly with no Focuser; the asserts below show that it wrote
                // COMportSecondary and left COMport at Box.Primary.
                new MultiTab(true).ShowDialog();
            }
            Assert.Equal(Box.Secondary, Settings.Default.COMportSecondary);
            Assert.Equal(Box.Primary, Settings.Default.COMport);
        }
    }

    /// <summary>
    /// With the focuser connected, the port controls are disabled and backlash accepts values up to
    /// 7000. A refused or empty entry shows a message box and leaves both the label and the device
    /// at the last accepted value.
    /// </summary>
    [Fact]
    public void SetsTheBacklashWithinItsRangeOnly()
    {
        using (new Box())
        {
            var focuser = new Focuser();
            focuser.Connected = true;
            // The label is captured three times: on opening, after the valid 2500, and after both
            // refused entries.
            string[] shown = new string[3];
            bool portLocked = false;
            // Created outside a using so that Messages can still be read after the using disposes
            // it; Dispose also rethrows any exception from the window step.
            var user = new User();
            user.On<MultiTab>(f =>
            {
                // The second tab is selected before the controls on it are used.
                User.Find<MaterialTabControl>(f, "materialTabControl1").SelectedIndex = 1;
                portLocked = !User.Find<MaterialComboBox>(f, "cbSerial").Enabled && !User.Find<MaterialButton>(f, "btnSetSerial").Enabled;
                var text = User.Find<MaterialTextBox>(f, "textBkl");
                var set = User.Find<MaterialButton>(f, "btnSetBkl");
                var label = User.Find<MaterialLabel>(f, "lbBkl");
                shown[0] = label.Text;
                text.Text = "2500";
                set.PerformClick();
                shown[1] = label.Text;
                text.Text = "7001";                            // out of range: refused
                set.PerformClick();
                text.Text = "";                                 // nothing entered
                set.PerformClick();
                shown[2] = label.Text;
            });
            using (user) focuser.SetupDialog();
            Assert.True(portLocked);
            // The first label shows the 100 that the device reports on opening; the last equals
            // the second because neither refused entry changed it.
            Assert.Equal(new[] { "Current BackLash: 100 steps", "Current BackLash: 2500 steps", "Current BackLash: 2500 steps" }, shown);
            // User clicked OK on both message boxes and kept their texts in order.
            Assert.Equal(new[] { "BackLash not in range 0<-->7000", "Please enter a valid value" }, user.Messages);
            // Read back through SharedResources, so the accepted value reached the device, not
            // just the label.
            Assert.Equal(2500, SharedResources.Focuser_GetBackLash(false));
        }
    }

    /// <summary>
    /// Changing a switch takes effect with no Set button: trace and dark mode go to Settings, dark
    /// mode also goes to the device, and reverse goes to the rotator.
    /// </summary>
    [Fact]
    public void TheSwitchesSetTraceDarkModeAndReverse()
    {
        using (new Box())
        {
            var rotator = new Rotator();
            rotator.Connected = true;
            Settings.Default.trace = false;
            bool reverseShown = true;
            string darkText = null;
            using (var first = new User())                     // a window opened and closed before
            {
                first.On<MultiTab>(f => { });
                rotator.SetupDialog();
            }
            var user = new User();
            user.On<MultiTab>(f =>
            {
                User.Find<MaterialTabControl>(f, "materialTabControl1").SelectedIndex = 1;
                // Read before any switch is changed, so it shows the state the window loaded.
                reverseShown = User.Find<MaterialSwitch>(f, "swEnaReverse").Checked;
                User.Find<MaterialSwitch>(f, "swEnaLog").Checked = true;
                User.Find<MaterialSwitch>(f, "swEnaDrkm").Checked = true;
                User.Find<MaterialSwitch>(f, "swEnaReverse").Checked = true;
                // Read right after the switch is checked, so it shows that the switch text follows
                // its state.
                darkText = User.Find<MaterialSwitch>(f, "swEnaDrkm").Text;
            });
            using (user) rotator.SetupDialog();
            Assert.False(reverseShown);                        // read from the box
            Assert.True(Settings.Default.trace);
            Assert.True(Settings.Default.drkmd);
            Assert.Equal("Dark Mode ON", darkText);
            Assert.True(SharedResources.Focuser_GetDarkMode(false));   // the box's LEDs are off
            Assert.True(rotator.Reverse);
            // Reset because Settings.Default is shared with the other tests.
            Settings.Default.trace = false;
        }
    }
}
