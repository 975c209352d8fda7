/*
 * Finds the focuser among attached HID devices by vendor and product ID, then exchanges
 * fixed-layout reports with it through Win32 file handles. FindTheHid must succeed first, because
 * it opens the handles and loads the capabilities whose report lengths size every buffer.
 * Hardware.UsbCommand calls ExchangeOutputReports and then ExInputReports as a pair.
 * ExchangeInputReports starts an asynchronous read instead, and GetInputReportData handles its
 * result on completion.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Win32.SafeHandles;
using System.Diagnostics;
using System.IO;

namespace ASCOM.PerfectStar
{
    public class PSUSB
    {
//<*********  Region: Private attributes  ***********************>
        #region Private Attributes
            DeviceManagement    MyDeviceManagement = new DeviceManagement();
            Hid                 MyHid = new Hid();

            IntPtr              deviceNotificationHandle;
            bool                exclusiveAccess;
            /// <summary>
            /// hidHandle is opened with no access rights and used for attributes, capabilities and
            /// reads; readHandle is overlapped, and writeHandle is a plain handle for writes.
            /// </summary>
            SafeFileHandle      hidHandle;
            string              hidUsage;
            /// <summary>
            /// Result of the last search; it is passed by reference into reads, so a read can
            /// change what HidFound reports.
            /// </summary>
            bool                myDeviceDetected;
            string              myDevicePathName;
            SafeFileHandle      readHandle;
            SafeFileHandle      writeHandle;

            /// <summary>
            /// Win32 CreateFile values: generic read and write access, shared read/write mode
            /// (1|2), the open-existing disposition, and the overlapped flag.
            /// </summary>
            private const uint  GenericRead         = 0x80000000;
            private const uint  GenericWrite        = 0x40000000;
            private const int   FileShareReadWrite  = 3;
            private const int   OpenExisting        = 3;
            private const int   FileFlagOverlapped  = 0x40000000;

        #endregion

//<*********  Region: Public attributes  ***********************>
        #region Public attributes
    
        public bool FindTheHid()
        {
            bool            deviceFound         = false;
            // FindDeviceFromGuid fills these slots; the loop below walks them until a match or all
            // 128 slots are tried.
            String[]        devicePathName      = new String[128];
            Guid            hidGuid             = Guid.Empty;
            int             memberIndex         = 0;
            // The IDs come from application settings, so they can be changed in the config file
            // without rebuilding.
            int             myProductID         = ASCOM.PerfectStar.Properties.Settings.Default.PoductId;
            int             myVendorID          = ASCOM.PerfectStar.Properties.Settings.Default.VendorId;
            bool            success             = false;

            try
            {
                myDeviceDetected = false;

                //Use a call to MyDeviceManagement.FindDeviceFromGuid() to check if any HIDs
                //with a matching GUID are attached.

                Hid.HidD_GetHidGuid(ref hidGuid);

                //If a HID has the guid:

                deviceFound = MyDeviceManagement.FindDeviceFromGuid(hidGuid, ref (devicePathName));

                //Get a handle to the device.

                if (deviceFound == true)
                {
                    memberIndex = 0;

                    do
                    {
                        //***
                        // API function: CreateFile
                        // Purpose: Retrieves a handle to a device.
                        // Accepts:
                        //  A device path name returned by SetupDiGetDeviceInterfaceDetail
                        //  The type of access requested (read/write).
                        //  FILE_SHARE attributes to allow other processes to access the device while this handle is open.
                        //  A Security structure or IntPtr.Zero. 
                        //  A creation disposition value. Use OPEN_EXISTING for devices.
                        //  Flags and attributes for files. Not used for devices.
                        //  Handle to a template file. Not used.
                        // Returns: a handle without read or write access.
                        // This enables obtaining information about all HIDs, even system-controlled HIDs.
                        //***

                        hidHandle = FileIO.CreateFile(devicePathName[memberIndex], 0, FileShareReadWrite, IntPtr.Zero, OpenExisting, 0, 0);

                        if (!(hidHandle.IsInvalid))
                        {
                            //The returned handle is valid,
                            //so get information about the device's capabilities for Input and Output reports.

                            MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes);

                            // Set on each candidate handle before its attributes are checked.
                            MyHid.SetNumberOfInputBuffers(hidHandle, 10);

                            success = Hid.HidD_GetAttributes(hidHandle, ref (MyHid.DeviceAttributes));

                            if (success)
                            {
                                Focuser.tl.LogStart(devicePathName[memberIndex], "HIDD_ATTRIBUTES structure filled without error.");
                                Focuser.tl.LogContinue(", Structure size:" + MyHid.DeviceAttributes.Size);
                                Focuser.tl.LogContinue(", Vendor ID:" + Convert.ToString(MyHid.DeviceAttributes.VendorID, 16));
                                Focuser.tl.LogContinue(", Product ID:" + Convert.ToString(MyHid.DeviceAttributes.ProductID, 16));
                                Focuser.tl.LogContinue(", Version Number:" + Convert.ToString(MyHid.DeviceAttributes.VersionNumber, 16));
                                String usbser = MyHid.GetDeviceSerialNumber( hidHandle);
                                Focuser.tl.LogFinish(", Serial Number:" + usbser);


                                // Both IDs must match; the first match ends the search and keeps
                                // its handle open for later use, while non-matching handles are
                                // closed.
                                if (MyHid.DeviceAttributes.VendorID == myVendorID && MyHid.DeviceAttributes.ProductID == myProductID)
                                {
                                    myDeviceDetected = true;
                                    myDevicePathName = devicePathName[memberIndex];
                                }
                                else
                                {
                                    //It's not a match, so close the handle.
                                    myDeviceDetected = false;
                                    hidHandle.Close();
                                }

                            }
                            else
                            {
                                myDeviceDetected = false;
                                hidHandle.Close();
                            }

                        }
                        //Keep looking until we find the device or there are no more left to examine.
                        memberIndex = memberIndex + 1;

                    }
                    while (!(((myDeviceDetected) || (memberIndex == devicePathName.Length))));

                }
                if (myDeviceDetected)
                {
                    //Get the device's capabilities.

                    MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle);

                    // Here success still holds the matched device's HidD_GetAttributes result,
                    // which was true.
                    if (success)
                    {
                        hidUsage = MyHid.GetHidUsage(MyHid.Capabilities);

                        // If the read handle fails, exclusiveAccess is set and no write handle is
                        // opened.
                        readHandle = FileIO.CreateFile(myDevicePathName, GenericRead, FileShareReadWrite, IntPtr.Zero, OpenExisting, FileFlagOverlapped, 0);

                        if (readHandle.IsInvalid)
                        {
                            exclusiveAccess = true;
                        }
                        else
                        {
                            writeHandle = FileIO.CreateFile(myDevicePathName, GenericWrite, FileShareReadWrite, IntPtr.Zero, OpenExisting, 0, 0);

                            // Flushes queued input reports so the first reply read belongs to the
                            // first command sent.
                            MyHid.FlushQueue(readHandle);
                        }
                    }
                }
                else
                {
                    Debug.WriteLine(" Device not found.");
                }

                return myDeviceDetected;
            }
            catch { throw; }
        }
        // FindTheHid

        public bool HidFound() 
        {
            // Returns the cached flag without contacting the device.
            return myDeviceDetected;
        }

        /// <summary>
        /// Builds the report as [0]=report ID 0, [1]=command, [2]=first parameter, [3..4]=second
        /// parameter little-endian. Through UsbCommand the second parameter is one byte, so [4] is
        /// 0; for example SetPositionLow with 0xA0 and 0x86 sends 0, 0x20, 0xA0, 0x86, 0.
        /// </summary>
        public void ExchangeOutputReports(byte status, int direction, int offset) 
        {
            byte[]  outputReportBuffer = null;
            Boolean success = false;


            try
            {
                success = false;

                // If either handle is invalid or no output length is known, nothing is written and
                // no error is raised here.
                if (!(readHandle.IsInvalid) && !(writeHandle.IsInvalid))
                {
                    if (MyHid.Capabilities.OutputReportByteLength > 0)
                    {
                        outputReportBuffer = new byte[MyHid.Capabilities.OutputReportByteLength];

                        outputReportBuffer[0] = 0;
                        outputReportBuffer[1] = status;
                        outputReportBuffer[2] = (System.Byte)direction;
                        outputReportBuffer[3] = (System.Byte)(offset & 0xff);
                        outputReportBuffer[4] = (System.Byte)(offset >> 8 & 0xff);

                        //Write an output report using API calls:

                        Hid.OutputReportViaInterruptTransfer MyOutputReportViaInterruptTransfer = new Hid.OutputReportViaInterruptTransfer();

                        success = MyOutputReportViaInterruptTransfer.Write(outputReportBuffer, writeHandle);
                    }
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Blocking read into a buffer of the device's input report length; index 0 is the report
        /// ID, which Hardware strips.
        /// </summary>
        public bool ExInputReports( ref byte[] inputReportBuffer) 
        {
            bool success = false;

            try
            {
                success = false;

                if (!(readHandle.IsInvalid) && !(writeHandle.IsInvalid))
                {
                    if (MyHid.Capabilities.InputReportByteLength > 0)
                    {
                        inputReportBuffer = new byte[MyHid.Capabilities.InputReportByteLength];

                        Hid.InputReportViaInterruptTransfer MyInputReportViaInterruptTransfer = new Hid.InputReportViaInterruptTransfer();

                        MyInputReportViaInterruptTransfer.Read(hidHandle, readHandle, writeHandle, ref myDeviceDetected, ref (inputReportBuffer), ref (success));

                        return success; 
                    }
                    else
                    {   // ReportBytelength <= 0
                        // Callers treat false as an input failure; Hardware.UsbCommand turns it
                        // into a DriverException.
                        return false;
                    }
                }
                else
                {   // not valid Write Handle
                    return false;
                }
            }
            catch { throw; }
        }

    /// <summary>
    /// Starts the same read on a thread-pool thread through BeginInvoke and returns at once;
    /// GetInputReportData receives the outcome.
    /// </summary>
    public   void ExchangeInputReports() 
        {
            byte[]      inputReportBuffer = null;


            bool        success = false;

            try
            {
                success = false;

                if ( !(readHandle.IsInvalid)  && !(writeHandle.IsInvalid) )
                {
                    if ( MyHid.Capabilities.InputReportByteLength > 0 )
                    {
                        inputReportBuffer = new byte[MyHid.Capabilities.InputReportByteLength];

                        IAsyncResult testRwInputReportThread = null;

                        Hid.InputReportViaInterruptTransfer MyInputReportViaInterruptTransfer = new Hid.InputReportViaInterruptTransfer();

                        ReadInputReportDelegate MyRIRD = new ReadInputReportDelegate(MyInputReportViaInterruptTransfer.Read);


                        testRwInputReportThread = MyRIRD.BeginInvoke(hidHandle, readHandle, writeHandle,ref myDeviceDetected, ref (inputReportBuffer), ref (success), new AsyncCallback(GetInputReportData), MyRIRD);

                    }
                }
            }
            catch
            {
                throw;
            }
        }

        #endregion


         void frmMain_Closed(System.Object eventSender, System.EventArgs eventArgs)
        {
            try
            {
               Shutdown();
            }
            catch
            {
                throw;
            }
        }

#region FinalizerDispose

        /// <summary>
        /// Closes each handle only if it exists and is valid, then stops device notifications for
        /// deviceNotificationHandle.
        /// </summary>
        private void Shutdown()
        {

            //Perform necessary shut down processes before exiting the program.

            try
            {
                if (!(hidHandle == null))
                {
                    if (!(hidHandle.IsInvalid))
                    {
                        hidHandle.Close();
                    }
                }

                if (!(readHandle == null))
                {
                    if (!(readHandle.IsInvalid))
                    {
                        readHandle.Close();
                    }
                }

                if (!(writeHandle == null))
                {
                    if (!(writeHandle.IsInvalid))
                    {
                        writeHandle.Close();
                    }
                }


                MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle);
            }
            catch
            {
                throw;
            }

        }

  

        ~PSUSB()
        {
        }

        #endregion


        /// <summary>
        /// Matches the Read signature, so BeginInvoke and EndInvoke can carry the ref parameters
        /// across the asynchronous call.
        /// </summary>
        private delegate void ReadInputReportDelegate(SafeFileHandle hidHandle, SafeFileHandle readHandle, SafeFileHandle writeHandle, ref bool myDeviceDetected, ref byte[] readBuffer, ref bool success);



        private void GetInputReportData(IAsyncResult ar)
        {
            byte[]  inputReportBuffer = null;

            bool    success             = false;

            try
            {
                ReadInputReportDelegate RIRD = (ReadInputReportDelegate)ar.AsyncState;
                // EndInvoke copies the ref results back, including the detection flag into
                // myDeviceDetected.
                RIRD.EndInvoke( ref (myDeviceDetected), ref (inputReportBuffer), ref (success), ar);

                if( ar.IsCompleted  && success)
                {
                    // On a successful read, the first four report bytes are appended as integers
                    // to debug_test.txt in the temp folder.
                    StreamWriter w = new StreamWriter(Path.Combine(Path.GetTempPath(), "debug_test.txt"),true);

                    w.WriteLine((int)inputReportBuffer[0]);
                    w.WriteLine((int)inputReportBuffer[1]);
                    w.WriteLine((int)inputReportBuffer[2]);
                    w.WriteLine((int)inputReportBuffer[3]);
                    w.Close();
                }
            }
            catch { throw; }



        } // GetInputReportData
 
    }
}
