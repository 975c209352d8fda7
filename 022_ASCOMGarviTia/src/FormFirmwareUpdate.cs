/*
 * Drives a firmware upload to the connected board through a timer-driven loop. The constructor
 * connects a Dome, marks a firmware update as in progress, reads the board version and then blocks
 * in ShowDialog. Picking a file with Open checks its name against that version and arms the timer.
 * The first tick reads the whole file and announces its length. Later ticks answer each "!From
 * <from> size <size>#" request with that slice plus a CRC16, until the board replies with echo
 * (success) or ignore (failure), or stays silent too long. Replies that arrive between steps are
 * queued in pendingData for the next tick.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.IO;

namespace ASCOM.GarviTia
{
    public partial class FormFirmwareUpdate : Form
    {
        /// <summary>
        /// Outcome of the file-name check. LooksOk continues without asking, LooksBad asks the user
        /// to confirm, and AbortUpgrade stops after the check has already told the user why.
        /// </summary>
        public enum FirmwareCheckResult
        {
            LooksOk,
            LooksBad,
            AbortUpgrade
        }

        /// <summary>
        /// Each message goes both to the console and to the daily log file through Helper.LogWrite,
        /// prefixed with the identifier in brackets.
        /// </summary>
        private void LogMessage(string identifier, string message)
        {
            Console.WriteLine("[" + identifier + "] " + message);
            Helper.LogWrite("[" + identifier + "] " + message);
        }

        /// <summary>
        /// Static, so the loaded image is shared by every instance of this form. It is replaced on
        /// each start, and every chunk request is checked against its length.
        /// </summary>
        static byte[] bytes;
        /// <summary>
        /// False until the first tick has loaded the file and sent the update command; each tick
        /// branches on it.
        /// </summary>
        bool updateStarted;
        Timer timer = new Timer();
        /// <summary>
        /// Counts consecutive ticks with nothing received. It is reset when a valid chunk request
        /// is served, and reaching 30 ends the update.
        /// </summary>
        int retries;
        /// <summary>
        /// Filled from the board's reply in the constructor. Its board flags choose the download
        /// link and the expected file name.
        /// </summary>
        TVersion version = new TVersion();
        Dome aLunDome;
        bool tolerateErrors = true;
        /// <summary>
        /// Offset of the last chunk request served, with -1 meaning none yet. Together with
        /// duplicateFromCount it only feeds the log and never stops a resend.
        /// </summary>
        int lastFromValue = -1;
        int duplicateFromCount = 0;
        /// <summary>
        /// Replies read at the end of one tick. They are consumed one per tick, before the link is
        /// polled again.
        /// </summary>
        Queue<string> pendingData = new Queue<string>();
        /// <summary>
        /// Parent dialog whose firmware-update control is re-enabled when this form closes or fails
        /// to connect.
        /// </summary>
        private SetupDialogForm setupform;
        public string fwFileName;

        /// <summary>
        /// Connects, marks the update as in progress and reads the board version, then shows the
        /// form modally, so construction does not return until the form is closed.
        /// </summary>
        public FormFirmwareUpdate(SetupDialogForm laotra)
        {
            InitializeComponent();
            aLunDome = new Dome(false);
            
            LogMessage("FirmwareUpdate", "Starting firmware update form");
            
            // Connected is set and then read back. If the link could not be opened, the
            // in-progress flag is cleared and the parent control re-enabled before the form
            // closes.
            aLunDome.Connected = true;
            aLunDome.CommandBool("setFwInProgress", true);

            if (!aLunDome.Connected)
            {
                LogMessage("FirmwareUpdate", "Connection failed during initialization");
                MessageBox.Show(this, "Can't connect with your device - please check the connection settings", "Sorry", MessageBoxButtons.OK);
                aLunDome.CommandBool("setFwInProgress", false);
                if (laotra != null)
                {
                    laotra.ReenableFWUpdate();
                }
                Close();
                return;
            }

            // The reply is parsed into version, whose flags later pick the download link and
            // validate the chosen file.
            string aux = aLunDome.CommandString("seletek tversion", false);
            version.Parse(aux);
            LogMessage("FirmwareUpdate", "Device version parsed: " + aux);

            aLunDome.CommandBool("setFwInProgress", true);

            this.TopMost = true;

            // Stored before ShowDialog because the Close button reads it, and ShowDialog returns
            // only after the form has closed.
            setupform = laotra;

            this.ShowDialog();
        }

        private void FormFirmwareUpdate_Load(object sender, EventArgs e)
        {
            Control.CheckForIllegalCrossThreadCalls = false;
            LogMessage("FirmwareUpdate", "Form loaded");
        }

        /// <summary>
        /// Clears the in-progress flag, disconnects and drops the Dome, so a second click skips
        /// that part. Any error is logged and the form still closes.
        /// </summary>
        private void btnClose_Click(object sender, EventArgs e)
        {
            try
            {
                LogMessage("FirmwareUpdate", "Closing firmware update form");
                if (aLunDome != null)
                {
                    aLunDome.CommandBool("setFwInProgress", false);
                    aLunDome.Connected = false;
                    aLunDome = null;
                }
                if (setupform != null)
                {
                    setupform.ReenableFWUpdate();
                }
            }
            catch (Exception ex)
            {
                LogMessage("FirmwareUpdate", "Error during close: " + ex.Message);
            }
            Close();
        }

        private void timer_Tick(object sender, EventArgs e)
        {
            // Stopping the timer on entry means a slow tick never overlaps the next one. It is
            // restarted only at the end, so every early return leaves the loop stopped.
            timer.Stop();
            string recv;
            // First tick after Open: it loads the file, tells the board the length, and sizes the
            // progress bar in bytes. For example, a 65536-byte file sends "seletek usbnetotaupdate
            // 65536", and the board's first request is read on a later tick.
            if (!updateStarted)
            {
                if (File.Exists(fwFileName) != false)
                {
                    LogMessage("FirmwareUpdate", "Starting firmware update with file: " + fwFileName);
                    updateStarted = true;
                    retries = 0;
                    lastFromValue = -1; // Reset duplicate detection
                    duplicateFromCount = 0;
                    bytes = File.ReadAllBytes(fwFileName);
                    
                    LogMessage("FirmwareUpdate", string.Format("File loaded, size: {0} bytes", bytes.Length));
                    aLunDome.CommandString("seletek usbnetotaupdate " + bytes.Length.ToString(), false);
                    LogMessage("FirmwareUpdate", string.Format("Update command sent: usbnetotaupdate {0}", bytes.Length));
                    
                    pBarUpdate.Value = 0;
                    pBarUpdate.Maximum = bytes.Length;
                    // The interval here is still the 25 ms that Open set.
                    timer.Start();
                }
                else
                {
                    LogMessage("FirmwareUpdate", "ERROR: Firmware file not found: " + fwFileName);
                    lblStatus.Text = "Firmware file not found";
                    btnClose.Enabled = true;
                    timer.Enabled = false;
                }
                return;
            }
            // Data queued at the end of the previous tick is handled before the link is polled
            // again, one message per tick.
            if (pendingData.Count != 0)
            {
                recv = pendingData.Dequeue();
                LogMessage("FirmwareUpdate", "Processing pending data: " + recv);
            }
            else
            {
                recv = BeaverHelper.TryOnceToRx(tolerateErrors);
            }
            // An empty string means nothing arrived. The else branch below counts it as a retry.
            if (recv != "")
            {
                LogMessage("FirmwareUpdate", "Received: " + recv);
                
                // An ignore reply is treated as failure and an echo reply as success. Both leave
                // the timer disabled.
                if (recv.Contains("!seletek ignore#") == true)
                {
                    LogMessage("FirmwareUpdate", "Update process failed - received ignore response");
                    lblStatus.Text = "Update process failed";
                    btnClose.Enabled = true;
                    timer.Enabled = false;
                    return;
                }
                else if (recv.Contains("!seletek echo#") == true)
                {
                    LogMessage("FirmwareUpdate", "Firmware updated successfully!");
                    lblStatus.Text = "Firmware updated successfully !!!";
                    btnClose.Enabled = true;
                    timer.Enabled = false;
                    // The user is told the shutter will update itself only when this board type
                    // acts as rotator with a shutter enabled.
                    if ((version.IsBeaver2_2M) && (version.RoleIsRotator) && (aLunDome.ShutterEnabled))
                    {
                        LogMessage("FirmwareUpdate", "Beaver2_2M rotator detected - shutter will auto-update");
                        MessageBox.Show(this, "The rotation unit will automatically update the shutter unit now.\nNo need to do so manually, just wait 20 seconds.\n\nAfter update, the shutter will reset and may close if not already closed.", "Please note");
                    }
                    return;
                }
                else
                {
                    // Bytes in front of the request (a line end left after the previous message)
                    // are dropped, so the message begins with "!From ".
                    if (recv.Contains("!From") == true)
                    {
                        recv = recv.Substring(recv.IndexOf("!From"));
                    }
                    // Extract From and Size from the request message
                    int fromIndex = recv.IndexOf(" size ");
                    int endIndex = recv.IndexOf("#");
                    // Expects "!From <from> size <size>#". The offset is read from index 6, just
                    // after "!From ". Example: "!From 1024 size 256#" gives from 1024, size 256.
                    // endIndex > fromIndex + 6 requires at least one size character.
                    if (recv.Contains("!From") == true && fromIndex >= 0 && endIndex > fromIndex + 6)
                    {
                        int from = Convert.ToInt32(recv.Substring(6, fromIndex - 6));
                        int size = Convert.ToInt32(recv.Substring(fromIndex + 6, endIndex - fromIndex - 6));

                        // Requests outside the file are logged and skipped, with nothing sent.
                        // Comparing size with bytes.Length - from keeps from + size from
                        // overflowing. With a 1000-byte file, from 900 size 200 fails (200 > 100),
                        // while from 1000 size 0 passes and sends only the CRC of no bytes,
                        // 0xFFFF.
                        if (from < 0 || size < 0 || from > bytes.Length || size > bytes.Length - from)
                        {
                            LogMessage("FirmwareUpdate", string.Format("Ignoring out-of-range request - From: {0} size: {1} (file size: {2})", from, size, bytes.Length));
                        }
                        else
                        {
                            int to = from + size;
                            
                            // Detect duplicate requests
                            if (from == lastFromValue)
                            {
                                duplicateFromCount++;
                                string warningMsg = string.Format("DUPLICATE REQUEST detected - From: {0} (duplicate #{1})", from, duplicateFromCount);
                                LogMessage("FirmwareUpdate", warningMsg);
                                Console.WriteLine("*** " + warningMsg + " ***");
                            }
                            else
                            {
                                lastFromValue = from;
                                duplicateFromCount = 0; // Reset counter for new position
                            }
                            
                            LogMessage("FirmwareUpdate", string.Format("Processing chunk: From {0} to {1} (size: {2})", from, to, to - from));
                            
                            lblStatus.Text = "Sending from: " + from.ToString() + " to: " + to.ToString();
                            // Progress is the requested offset in bytes, measured against a
                            // Maximum equal to the file length.
                            pBarUpdate.Value = from;
                            // A valid request resets the silence counter, so the 30-tick limit
                            // applies to consecutive empty polls, not to the whole upload.
                            retries = 0;

                            // The buffer holds the chunk followed by two CRC bytes, and the CRC
                            // covers only the chunk's size bytes. A 256-byte chunk gives a
                            // 258-byte send.
                            byte[] sendBuf = new byte[size + 2];
                            int i;
                            int j = 0;
                            for (i = from; i < to; i++)
                            {
                                sendBuf[j] = bytes[i];
                                j++;
                            }
                            ushort crc = Crc16.ComputeChecksum(sendBuf, size);
                            byte crc0, crc1;
                            crc0 = (byte)(crc >> 8);
                            crc1 = (byte)(crc & 0xff);
                            // The CRC goes low byte first: 0x1234 is sent as 0x34 and then 0x12.
                            sendBuf[j++] = crc1;
                            sendBuf[j++] = crc0;
                            
                            LogMessage("FirmwareUpdate", string.Format("Sending {0} bytes from {1}, CRC={2:X4}", sendBuf.Length, from, crc));
                            // Raw bytes go out without "!...#" framing. SendBytes does nothing
                            // when Helper holds no connection object.
                            BeaverHelper.SendBytes(sendBuf);
                        }
                    }
                }
            }
            else
            {
                // Only empty polls are counted. A non-empty reply that matches none of the
                // patterns above neither counts nor resets retries.
                retries++;
                if (retries >= 30)
                {
                    LogMessage("FirmwareUpdate", string.Format("Update process failed after {0} retries - timeout", retries));
                    lblStatus.Text = "Update process failed";
                    btnClose.Enabled = true;
                    timer.Enabled = false;
                    return;
                }
                else
                {
                    // Every tenth empty poll is logged, while the label shows each one.
                    if (retries % 10 == 0)
                    {
                        LogMessage("FirmwareUpdate", string.Format("Syncing... retry {0}/100", retries));
                    }
                    lblStatus.Text = "Syncing... " + retries.ToString();
                }
            }
            // A second poll after handling picks up any reply that arrived in the meantime. It is
            // queued, and the next tick runs after 1 ms instead of 5 to handle it.
            recv = BeaverHelper.TryOnceToRx(tolerateErrors);
            if (recv != "")
            {
                LogMessage("FirmwareUpdate", "Buffering extra data: " + recv);
                pendingData.Enqueue(recv);
                timer.Interval = 1;
            }
            else
            {
                timer.Interval = 5;
            }
            timer.Start();
        }

        /// <summary>
        /// Opens the download address matching the board flags read at startup. The flags are
        /// checked in a fixed order, so the first true flag wins. A board whose updates are handled
        /// elsewhere, or one that was not identified, gets a message instead and nothing is opened.
        /// </summary>
        private void linkCyderia_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            linkCyderia.LinkVisited = true;
            LogMessage("FirmwareUpdate", "Download link clicked");

            string url = null;
            
            if (version.IsBeaver3MP)
            {
                url = "https://firmware.example/beaver3mp/current/beaver3mp.bin";
            }
            else if (version.IsBeaver2_2M)
            {
                url = "https://firmware.example/beaver/current/beaver.bin";
            }
            else if (version.IsCaterpillarSSR)
            {
                url = "https://firmware.example/caterpillar/current/caterpillarssr.bin";
            }
            else if (version.IsStarling)
            {
                LogMessage("FirmwareUpdate", "Starling update attempted - managed by administrator");
                MessageBox.Show(this, "Starling updates are managed by the observatory administrator.", "Sorry", MessageBoxButtons.OK);
                return;
            }
            else
            {
                LogMessage("FirmwareUpdate", "Cannot determine board version for download");
                MessageBox.Show(this, "Cannot determine board version.\nPlease download firmware manually and select the file using the 'Open' button", "Sorry", MessageBoxButtons.OK);
                return;
            }

            LogMessage("FirmwareUpdate", "Opening URL: " + url);
            // Process.Start with a web address hands it to the system's default handler.
            System.Diagnostics.Process.Start(url);
        }

        /// <summary>
        /// Checks only the file name, never the contents. The extension must be .bin and the bare
        /// name must be the one expected for the board, both ignoring case, so "C:\fw\BEAVER.BIN"
        /// passes when IsBeaver2_2M is set. A correct name for a different board, or an
        /// unidentified board, gives LooksBad. Reaching the IsStarling branch shows its message and
        /// gives AbortUpgrade.
        /// </summary>
        private FirmwareCheckResult CheckFWFileLooksOkForProduct(string binfname)
        {
            LogMessage("FirmwareUpdate", "Checking firmware file: " + binfname);
            
            if (!binfname.EndsWith(".bin", StringComparison.OrdinalIgnoreCase) == true)
            {
                LogMessage("FirmwareUpdate", "File validation failed - not a .bin file");
                return FirmwareCheckResult.LooksBad;
            }

            string onlyname;
            onlyname = System.IO.Path.GetFileName(binfname);
            LogMessage("FirmwareUpdate", "Validating file name: " + onlyname);

            if (version.IsBeaver3MP && (onlyname.Equals("beaver3mp.bin", StringComparison.OrdinalIgnoreCase) == true))
            {
                LogMessage("FirmwareUpdate", "File validation passed - Beaver3MP file");
                return FirmwareCheckResult.LooksOk;
            }
            else if (version.IsBeaver2_2M && (onlyname.Equals("beaver.bin", StringComparison.OrdinalIgnoreCase) == true))
            {
                LogMessage("FirmwareUpdate", "File validation passed - Beaver2_2M file");
                return FirmwareCheckResult.LooksOk;
            }
            else if (version.IsCaterpillarSSR && (onlyname.Equals("caterpillarssr.bin", StringComparison.OrdinalIgnoreCase) == true))
            {
                LogMessage("FirmwareUpdate", "File validation passed - CaterpillarSSR file");
                return FirmwareCheckResult.LooksOk;
            }
            else if (version.IsStarling)
            {
                LogMessage("FirmwareUpdate", "Starling update blocked - managed by administrator");
                MessageBox.Show(this, "Starling updates are managed by the observatory administrator.", "Sorry", MessageBoxButtons.OK);
                return FirmwareCheckResult.AbortUpgrade;
            }
            
            LogMessage("FirmwareUpdate", "File validation failed - incorrect file for product type");
            return FirmwareCheckResult.LooksBad;
        }

        /// <summary>
        /// Lets the user pick the image and applies the name check. On acceptance it resets the
        /// upload state and arms the timer; the file itself is read on the first tick, not here.
        /// </summary>
        private void cmdOpen_Click(object sender, EventArgs e)
        {
            LogMessage("FirmwareUpdate", "Open file dialog requested");
            
            string initialDir = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

            using (OpenFileDialog openFileDialog = new OpenFileDialog())
            {
                openFileDialog.InitialDirectory = initialDir;
                openFileDialog.Title = "Open your firmware bin file";
                openFileDialog.Filter = "bin files (*.bin)|*.bin|All files (*.*)|*.*";
                openFileDialog.FilterIndex = 1;
                openFileDialog.RestoreDirectory = true;

                if (openFileDialog.ShowDialog() == DialogResult.OK)
                {
                    LogMessage("FirmwareUpdate", "File selected: " + openFileDialog.FileName);
                    
                    FirmwareCheckResult fwCheckRes = CheckFWFileLooksOkForProduct(openFileDialog.FileName);
                    
                    // LooksBad continues only after the user answers Yes. AbortUpgrade returns
                    // silently because the check has already shown its message.
                    if (fwCheckRes == FirmwareCheckResult.LooksBad)
                    {
                        LogMessage("FirmwareUpdate", "File validation failed - asking user confirmation");
                        if (MessageBox.Show(this, "The selected file does not seem to be a valid firmware file for your product, or the product cannot be identified.\nA wrong file could damage your product.\n\nAre you sure you want to continue?", "Warning", MessageBoxButtons.YesNo) == DialogResult.No)
                        {
                            LogMessage("FirmwareUpdate", "User cancelled after validation warning");
                            return;
                        }
                        LogMessage("FirmwareUpdate", "User confirmed to continue despite validation warning");
                    }
                    else if (fwCheckRes == FirmwareCheckResult.AbortUpgrade) 
                    {
                        LogMessage("FirmwareUpdate", "Upgrade aborted by validation check");
                        return;
                    }
                    
                    fwFileName = openFileDialog.FileName;
                    
                    LogMessage("FirmwareUpdate", "Starting firmware update process");
                    lblStatus.Text = "Starting firmware update...";
                    // Clearing updateStarted makes the next tick load the file again, so a second
                    // Open after a finished or failed run starts over.
                    updateStarted = false;
                    lastFromValue = -1; // Reset duplicate detection
                    duplicateFromCount = 0;

                    timer.Enabled = true;
                    timer.Start();
                    timer.Interval = 25;
                    // Removing the handler before adding it keeps exactly one subscription however
                    // many times Open is used, so each tick runs the loop once.
                    timer.Tick -= new EventHandler(timer_Tick);
                    timer.Tick += new EventHandler(timer_Tick);
                }
                else
                {
                    LogMessage("FirmwareUpdate", "File selection cancelled by user");
                }
            }

            return;
        }
    }
}
