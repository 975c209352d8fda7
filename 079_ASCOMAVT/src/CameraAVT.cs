/*
 * Drives one camera through the UniControl .NET libraries on behalf of the GenCamera base class.
 * The constructor initializes the library and attaches handlers for node-list, frame-ready,
 * frame-dropped and frame-error callbacks. m_Open picks a camera by index, opens it and copies its
 * feature limits into a_CameraParameters; the setters check those cached limits before writing to
 * the camera. OneShot and ContinuousShot run Grab, on a worker thread or inline when a trigger is
 * active. Grab calls SetupGrab to prepare a free-mode grab, reads one native frame into rawbuffer
 * and unpacks it into the int array that m_GetLastImageArray returns. m_grabThreadRun and m_open
 * gate which of these calls may start, and m_lockObject guards the queue of grab results.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using AlliedVisionTech.UniControlNet;
using AlliedVisionTech.UniFoundationNet;
using AlliedVisionTech.UniTransformNet;
using System.Reflection;


namespace ASCOM.AVT
{
    internal class CameraAVT : GenCamera
    {
        /// <summary>
        /// Sets the row count of CamerasInfo, which has 2 rows of 3 strings each.
        /// </summary>
        const uint NUM_DEVICES = 2U;
        /// <summary>
        /// Caps the m_grabbedBuffers queue in EnqueueTakenImage, is the start value of
        /// m_numberOfBuffersUsed and is the buffer count SetupGrab passes by ref to
        /// PrepareFreeGrab.
        /// </summary>
        const uint NUM_BUFFERS = 25U;
        const uint GIGE_PACKET_SIZE = 1500U;
        const uint GIGE_PROTOCOL_OVERHEAD = 36U;

        private AlliedVisionTech.UniFoundationNet.FreeMode Mode = new AlliedVisionTech.UniFoundationNet.FreeMode();
        /// <summary>
        /// The array containing all the available Modes
        /// </summary>
        FreeMode[] FreeModes;

        /// <summary>
        /// Set only by m_OpenCamera. Every feature call below goes through it, so m_Open must
        /// succeed before any setter, getter or grab is used.
        /// </summary>
        UniCamera Cam;

        /// <summary>
        /// A two-dimensional table of NUM_DEVICES rows and 3 columns, so valid indices are [0..1,
        /// 0..2].
        /// </summary>
        public string[,] CamerasInfo = new string[NUM_DEVICES, 3];
        TriggerCtrlInfo TriggerInfo;
        ImageCam ImageData;

        #region "Old variables"

        /// <summary>
        /// Assigned only by the members listed with it, if at all.
        /// </summary>
        protected bool m_converterOutputFormatIsColor;
        /// <summary>
        /// Set by OneShot and ContinuousShot just before a worker thread starts. Grab clears it
        /// when the frame is delivered or when it fails, and Stop clears it before joining.
        /// ContinuousShot will not start while it is true.
        /// </summary>
        protected bool m_grabThreadRun;
        /// <summary>
        /// True after m_OpenCamera or OnDeviceOpenedEvent. Cleared by m_CloseCamera and by the
        /// closing and closed events. OneShot, ContinuousShot, Stop, Close and OnDeviceRemovedEvent
        /// all check it.
        /// </summary>
        protected bool m_open;
        /// <summary>
        /// OneShot sets it to true and ContinuousShot sets it to false.
        /// </summary>
        protected bool m_grabOnce;

        protected bool m_removed;
        /// <summary>
        /// Holds the most recently started worker. It is assigned only together with setting
        /// m_grabThreadRun to true, which is what Stop relies on before calling IsAlive and Join.
        /// </summary>
        protected Thread m_grabThread;
        /// <summary>
        /// Every read or change of m_grabbedBuffers in this class happens inside a lock on this
        /// object.
        /// </summary>
        protected Object m_lockObject;
        /// <summary>
        /// Used as a FIFO. EnqueueTakenImage appends at the end, GetCurrentImage and GetRawBuffer
        /// read index 0, ReleaseImage removes index 0, and SetupGrab empties it before each grab.
        /// </summary>
        protected List<GrabResult> m_grabbedBuffers;
        /// <summary>
        /// Created once in the constructor. EnqueueTakenImage adds this object to the queue.
        /// </summary>
        private GrabResult CurrentgrabResult;
        protected Thread m_StatsDisplay;

        /// <summary>
        /// Starts at NUM_BUFFERS and is set to 1 by OneShot.
        /// </summary>
        protected uint m_numberOfBuffersUsed = NUM_BUFFERS;
        /// <summary>
        /// Holds pending error text. GetLastErrorMessage returns it and resets it to empty, so each
        /// message is handed out once.
        /// </summary>
        protected String m_lastError = "";

        /// <summary>
        /// The timeout Grab computes from the exposure settings and passes to GrabNativeImageEx.
        /// </summary>
        private uint GrabWaitingDelay = 0;
        #endregion


        public uint numDevicesAvail = 0;
        public int BuffersUsed = 0;
        /// <summary>
        /// Grab resets it to zero. OnFrameDropped, OnFrameError and a full queue in
        /// EnqueueTakenImage each add one.
        /// </summary>
        public int LostFrames = 0;
        public int TimeOut = 0;
        /// <summary>
        /// Grab resets it to zero, and OnFrameDropped and OnFrameError add one each, so it moves
        /// together with LostFrames except for queue overflows.
        /// </summary>
        public int GrabError = 0;
        int BufferPurge = 0;

        /// <summary>
        /// Built fresh in SetupGrab with left alignment and passed to GrabNativeImageEx. This is
        /// one reason Grab always calls SetupGrab first.
        /// </summary>
        UniTransportFormatInfo UniFormat;
        /// <summary>
        /// Allocated per grab with one byte per pixel (AOI_X × AOI_Y) and handed to ImageCam as its
        /// 8-bit buffer. The frame data itself arrives in rawbuffer.
        /// </summary>
        byte[] buffer;
        /// <summary>
        /// Allocated per grab as AOI_X × AOI_Y × bytes per pixel and filled by GrabNativeImageEx.
        /// The unpack loop steps through it by that same byte count.
        /// </summary>
        byte[] rawbuffer;
        /// <summary>
        /// An int[AOI_X, AOI_Y] that is replaced with a new array on each successful grab. It stays
        /// null until the first one, and m_GetLastImageArray throws while it is null.
        /// </summary>
        Array imagearray;

        uint payloadSize;
        int bufferIndex;
        int nGrabs;
        byte min;
        byte max;
        uint nStreams;
        bool isAvail;
        bool isReady;
        /// <summary>
        /// Read by OnDeviceRemovedEvent, which may run on whatever thread raises the library
        /// callback, and written by CleanUpGrab and Grab. The volatile modifier makes each read see
        /// the latest write.
        /// </summary>
        public volatile bool GrabInProgress;
        public byte[] image;
        /// <summary>
        /// Set by m_SetExternalTriggerMode and cleared by m_DisableExternalTriggerMode. When it is
        /// true, ContinuousShot runs Grab on the calling thread instead of a worker.
        /// </summary>
        bool TriggerActive;
        bool StatsWindowsInProgress;

        #region "Callbacks"

        /// <summary>
        /// Each event overrides the GenCamera event of the same name and is typed with the
        /// GenCamera delegate. OnFrameReadyEvent, OnFrameDropped, OnFrameError,
        /// OnDeviceRemovedEvent, ShowException, Grab and EnqueueTakenImage invoke events directly
        /// without checking for subscribers, so handlers for those events have to be attached
        /// before the camera is used.
        /// </summary>
        public delegate void GrabTimeOutEventHandler();
        public override event GenCamera.GrabTimeOutEventHandler GrabTimeOutEvent;

        public delegate void DeviceOpenedEventHandler();
        public override event GenCamera.DeviceOpenedEventHandler DeviceOpenedEvent;

        public delegate void DeviceClosingEventHandler();
        public override event GenCamera.DeviceClosingEventHandler DeviceClosingEvent;

        public delegate void DeviceClosedEventHandler();
        public override event GenCamera.DeviceClosedEventHandler DeviceClosedEvent;

        public delegate void GrabbingStartedEventHandler();
        public override event GenCamera.GrabbingStartedEventHandler GrabbingStartedEvent;

        public delegate void ImageReadyEventHandler();
        public override event GenCamera.ImageReadyEventHandler ImageReadyEvent;

        public delegate void GrabbingStoppedEventHandler();
        public override event GenCamera.GrabbingStoppedEventHandler GrabbingStoppedEvent;

        public delegate void GrabErrorEventHandler();
        public override event GenCamera.GrabErrorEventHandler GrabErrorEvent;

        public delegate void DeviceRemovedEventHandler();
        public override event GenCamera.DeviceRemovedEventHandler DeviceRemovedEvent;

        public delegate void MainWindowSaturationEventHandler();
        public override event GenCamera.MainWindowSaturationEventHandler MainWindowSaturationEvent;

        public delegate void LostFrameEventHandler();
        public override event GenCamera.LostFrameEventHandler LostFrameEvent;

        public delegate void ExceptionEventHandler();
        public override event GenCamera.ExceptionEventHandler ExceptionEvent;

        public delegate void CamerareadingEventHandler();
        public override event GenCamera.CamerareadingEventHandler CameraReadingEvent;

        public delegate void CameraDownloadingEventHandler();
        public override event GenCamera.CameraDownloadingEventHandler CameraDownloadingEvent;

        /// <summary>
        /// The element type of m_grabbedBuffers. It pairs the decoded ImageCam with the raw bytes
        /// it was built from.
        /// </summary>
        protected class GrabResult
        {
            public ImageCam ImageData;
            public byte[] RawBuffer;
        }

        #endregion


        public override void HandleMessage(int wParam, int lParam)
        {
        }


        #region "Constructor"


        /// <summary>
        /// The Constructor
        /// </summary>
        public CameraAVT()
        {
            // The library is initialized before any other UniControl call and before the callback
            // subscriptions below. This runs on every construction.
            UniControl.Init();
            m_lockObject = new Object();


            m_grabbedBuffers = new List<GrabResult>();

            CurrentgrabResult = new GrabResult();


            // set binning
            a_CameraParameters.BinningX = 1;
            // Binning starts at 1 with a maximum of 3 on both axes. m_GetCameraParameters later
            // overrides one or both maxima depending on the interface type.
            a_CameraParameters.BinningXMax = 3;
            a_CameraParameters.BinningY = 1;
            a_CameraParameters.BinningYMax = 3;

            // Any node-list change is routed to OnDeviceRemovedEvent, which reports it only while
            // the camera is open and no grab is in progress.
            UniControl.OnNodeListChanged += OnDeviceRemovedEvent;

            // Register callback method for OnFrameReady
            UniControl.OnFrameReady += OnFrameReadyEvent;

            // Dropped frames and frame errors go to handlers that update the same two counters and
            // raise LostFrameEvent.
            UniControl.OnFrameDropped += OnFrameDropped;

            UniControl.OnFrameError += OnFrameError;
        }


        #endregion


        #region "Methods/UI"

        /// <summary>
        /// Some input parameters could cause a runtime exception
        /// if this happens it is catched and reported
        /// </summary>
        /// <param name="e"></param>
        /// <param name="additionalErrorMessage"></param>
        private void ShowException(Exception e, String additionalErrorMessage)
        {
            // Example: a message "Timeout" with an empty extra string becomes "Timeout" followed
            // by two newlines, the header line, a newline and nothing else.
            string info = "\n\nLast error message (may not belong to the exception):\n" + additionalErrorMessage;
            ExceptionMessage = e.Message + info;
            // ExceptionMessage is stored before the event is raised, so handlers can read the full
            // text. The same text is then written through m_WriteException.
            ExceptionEvent();

            m_WriteException(e.Message + info);


        }


        public override void m_Initialize_Messages()
        {
        }

        public override void m_InitializeCameraControl()
        {



        }

        // The object model offers no stored parameter sets, so nothing is saved or loaded.
        public override bool m_SaveCameraParameters(int CameraIndex)
        {
            return false;
        }

        public override bool m_LoadCameraParameters(int CameraIndex)
        {
            return false;
        }

        public override bool m_IsCameraAvailable(int CameraIndex)
        {
            // Example: with two cameras attached, indices 0 and 1 give true and 2 gives false. A
            // negative index also passes this comparison.
            return CameraIndex < UniControl.GetCameras().Length;
        }

        public override void m_GetCameraParameters(int CameraIndex)
        {
            // Copies limits and current values from the opened camera into a_CameraParameters. The
            // setters check against these cached limits, so this has to run, as m_OpenCamera does,
            // before they are used. An exception stops the remaining reads, leaves later fields as
            // they were and is reported through ShowException rather than thrown.
            try
            {

                a_CameraParameters.SensorWidth = Cam.MaxImageWidth;
                a_CameraParameters.SensorHeight = Cam.MaxImageHeight;

                if (Cam.HasFeature(enUniFeature.UniFeatureGain))
                {
                    // When the camera has no gain feature these fields are left untouched, and
                    // m_SetGain also refuses to write.
                    a_CameraParameters.GainMax = Cam.GetFeatureMax(enUniFeature.UniFeatureGain);
                    a_CameraParameters.GainMin = Cam.GetFeatureMin(enUniFeature.UniFeatureGain);
                    a_CameraParameters.Gain = Cam.GetFeatureValue(enUniFeature.UniFeatureGain);
                }

                a_CameraParameters.GainBoostSupported = false;

                a_CameraParameters.LogModeSupported = false;

                if (Cam.HasFeature(enUniFeature.UniFeatureExposureAuto))
                {

                    a_CameraParameters.ExposureAutoSupported = true;
                }
                else
                {

                    a_CameraParameters.ExposureAutoSupported = false;
                }


                // In any shutter state other than Once, the auto algorithm feature is written as 0
                // and the exposure range and value are read. In the Once state only ExposureAuto
                // is set, and the exposure limits keep their earlier values.
                if (Cam.GetFeatureStatus(enUniFeature.UniFeatureShutter) != enUniFeatureState.UniFeatureStateOnce)
                {
                    Cam.SetFeatureValue(enUniFeature.UniFeatureExposureAutoAlg, 0);
                    a_CameraParameters.ExposureTimeAbsMax = Cam.GetFeatureMax(enUniFeature.UniFeatureExposureTime);
                    a_CameraParameters.ExposureTimeAbsMin = Cam.GetFeatureMin(enUniFeature.UniFeatureExposureTime);
                    a_CameraParameters.ExposureTimeAbs = Cam.GetFeatureValue(enUniFeature.UniFeatureExposureTime);

                    // A current exposure below the minimum is raised to it and written back. For
                    // example, a minimum of 10 and a current value of 5 leave both the cache and
                    // the camera at 10. The uint cast drops any fraction.
                    if (a_CameraParameters.ExposureTimeAbs < a_CameraParameters.ExposureTimeAbsMin)
                    {
                        a_CameraParameters.ExposureTimeAbs = a_CameraParameters.ExposureTimeAbsMin;
                        Cam.SetFeatureValue(enUniFeature.UniFeatureExposureTime, (uint)a_CameraParameters.ExposureTimeAbs);
                    }
                }
                else
                {
                    a_CameraParameters.ExposureAuto = true;
                }

                if (Cam.HasFeature(enUniFeature.UniFeatureBlackLevel))
                {
                    a_CameraParameters.BlackMax = Cam.GetFeatureMax(enUniFeature.UniFeatureBlackLevel);
                    a_CameraParameters.BlackMin = Cam.GetFeatureMin(enUniFeature.UniFeatureBlackLevel);
                    a_CameraParameters.Black = Cam.GetFeatureValue(enUniFeature.UniFeatureBlackLevel);

                }
                if (Cam.HasFeature(enUniFeature.UniFeatureGamma))
                {
                    a_CameraParameters.Has_Gamma = true;
                    // Gamma_Enabled follows whether the gamma feature is read-write. This is the
                    // same state m_SetGammaOnOff switches between read-write and read-only.
                    if (Cam.GetFeatureStatus(enUniFeature.UniFeatureGamma) == enUniFeatureState.UniFeatureStateReadWrite)
                    {
                        a_CameraParameters.Gamma_Enabled = true;

                    }
                    else
                    {
                        a_CameraParameters.Gamma_Enabled = false;

                    }

                    a_CameraParameters.GammaMax = Cam.GetFeatureMax(enUniFeature.UniFeatureGamma);
                    a_CameraParameters.GammaMin = Cam.GetFeatureMin(enUniFeature.UniFeatureGamma);
                    a_CameraParameters.Gamma = Cam.GetFeatureValue(enUniFeature.UniFeatureGamma);
                }
                else
                {
                    a_CameraParameters.Has_Gamma = false;
                }
                // max with and height
                if (a_CameraParameters.WidthMax == 0)
                {
                    a_CameraParameters.WidthMax = Cam.MaxImageWidth;
                }

                if (a_CameraParameters.HeightMax == 0)
                {
                    a_CameraParameters.HeightMax = Cam.MaxImageHeight;
                }

                // actual Width and height
                if (a_CameraParameters.Width == 0)
                {
                    a_CameraParameters.Width = Cam.CurImageWidth;
                }

                if (a_CameraParameters.Height == 0)
                {
                    a_CameraParameters.Height = Cam.CurImageHeight;
                }

                // aoi is the same as width and height
                if (a_CameraParameters.AOI_X == 0)
                {
                    a_CameraParameters.AOI_X = Cam.CurImageWidth;
                }

                if (a_CameraParameters.AOI_Y == 0)
                {
                    a_CameraParameters.AOI_Y = Cam.CurImageHeight;
                }

                // The thresholds are cumulative, so a depth of 12 sets Mono8 and Mono12, and 16
                // sets all three. These flags are only ever set to true here.
                if (Cam.MaxImageDepth >= 8)
                {
                    a_CameraParameters.Supports_Mono8 = true;
                }
                if (Cam.MaxImageDepth >= 12)
                {
                    a_CameraParameters.Supports_Mono12 = true;
                }
                if (Cam.MaxImageDepth >= 16)
                {
                    a_CameraParameters.Supports_Mono16 = true;
                }


                // The enum name is stored as text. SetupGrab asks for MONO_12 for any value other
                // than exactly "Mono8". Grab uses two bytes per pixel only for "Mono12" or
                // "Mono16". m_GetBandwidth counts two bytes for anything but "Mono8".
                a_CameraParameters.PixelFormat = Cam.CurColorCodeEn.ToString();

                // binning
                if (Cam.InterfaceType == enUniInterfaceType.UniInterfaceCL)
                {
                    a_CameraParameters.BinninXSupported = true;
                    a_CameraParameters.BinninYSupported = true;
                    a_CameraParameters.BinningXMax = 1;
                }
                else
                {
                    a_CameraParameters.BinninXSupported = false;
                    a_CameraParameters.BinninYSupported = false;

                    a_CameraParameters.BinningYMax = 1;
                }

                FreeMode[] modes;
                modes = Cam.FreeModes;
                if (Cam.InterfaceType == enUniInterfaceType.UniInterfaceCL)
                {


                    // In FreeModes order, each mode whose decimation exceeds the current BinningX
                    // or BinningY overwrites the matching maximum with its own decimation.
                    foreach (FreeMode mode in modes)
                    {

                        if (mode.HorizontalDecimation > a_CameraParameters.BinningX)
                        {
                            a_CameraParameters.BinningXMax = mode.HorizontalDecimation;
                        }
                        if (mode.VerticalDecimation > a_CameraParameters.BinningY)
                        {
                            a_CameraParameters.BinningYMax = mode.VerticalDecimation;
                        }


                    }
                }


                a_CameraParameters.SupportTriggerBurst = false;
            }
            catch (Exception e)
            {

                ShowException(e, GetLastErrorMessage());
            }
        }

        /// <summary>
        /// The request is accepted only when it is at or below the cached maximum and auto exposure
        /// is off. Out-of-range values are ignored without an error. The camera gets the value
        /// truncated to uint, while the cache keeps the float.
        /// </summary>
        public override void m_SetExposure(int CameraIndex, float Exposure)
        {

            if (Exposure <= a_CameraParameters.ExposureTimeAbsMax && !a_CameraParameters.ExposureAuto)
            {
                try
                {
                    
                    Cam.SetFeatureValue(enUniFeature.UniFeatureExposureTime, (uint)Exposure);
                    a_CameraParameters.ExposureTimeAbs = Exposure;

                    // Example: 1200 sets BufferPurgeMax to 10 and 8000 sets it to 5.
                    if ( a_CameraParameters.ExposureTimeAbs < 5000.0 )
                    {
                        BufferPurgeMax = 10;
                    }
                    else
                    {
                        BufferPurgeMax = 5;
                    }
                    
                   
                }
                catch (Exception e)
                {

                    ShowException(e, GetLastErrorMessage());
                }


            }
        }

        public override void m_SetEnableExposureAuto(int CameraIndex)
        {

            try
            {
                // The Once state set here is what m_GetCameraParameters treats as auto exposure.
                // While ExposureAuto is true, m_SetExposure makes no changes.
                Cam.SetFeatureStatus(enUniFeature.UniFeatureShutter, enUniFeatureState.UniFeatureStateOnce);
                a_CameraParameters.ExposureAuto = true;
                a_CameraParameters.ExposureAutoSupported = true;
            }
            catch (Exception ex)
            {
                ShowException(ex, GetLastErrorMessage());
            }
        }

        public override void m_SetDisableExposureAuto(int CameraIndex)
        {
            try
            {
                // Returning the shutter to read-write and clearing ExposureAuto lets m_SetExposure
                // write again.
                Cam.SetFeatureStatus(enUniFeature.UniFeatureShutter, enUniFeatureState.UniFeatureStateReadWrite);

                a_CameraParameters.ExposureAuto = false;

            }
            catch (Exception ex)
            {
                ShowException(ex, GetLastErrorMessage());
            }
        }

        public override void m_SetGain(int CameraIndex, long Gain)
        {

            // Gain must lie in the inclusive range [GainMin, GainMax] cached by
            // m_GetCameraParameters. Anything else is ignored without an error. HasFeature is
            // called before the try block, so it needs an opened Cam.
            if (Cam.HasFeature(enUniFeature.UniFeatureGain)
                && Gain <= a_CameraParameters.GainMax && Gain >= a_CameraParameters.GainMin)
            {
                try
                {

                    /*
                     * Set actual Value
                     */
                    Cam.SetFeatureValue(enUniFeature.UniFeatureGain, (uint)Gain);

                    // update local parameters
                    a_CameraParameters.Gain = Gain;

                }
                catch (Exception e)
                {

                    ShowException(e, GetLastErrorMessage());
                }
            }


        }

        

        public override void m_SetBlack(int CameraIndex, long Black)
        {
            // Same pattern as m_SetGain: the inclusive range [BlackMin, BlackMax] is checked, the
            // value goes to the camera as uint and the cache is updated only after the write
            // succeeds.
            if (Cam.HasFeature(enUniFeature.UniFeatureBlackLevel)
                 && Black <= a_CameraParameters.BlackMax && Black >= a_CameraParameters.BlackMin)
            {
                try
                {

                    /*
                     * Set actual Value
                     */
                    Cam.SetFeatureValue(enUniFeature.UniFeatureBlackLevel, (uint)Black);

                    // update local parameters
                    a_CameraParameters.Black = Black;



                }
                catch (Exception e)
                {

                    ShowException(e, GetLastErrorMessage());
                }
            }



        }

        public override void m_SetGammaOnOff(int CameraIndex, bool Gamma_On)
        {

            // Cameras without a gamma feature ignore the call. Otherwise the feature state and the
            // cached Gamma_Enabled are changed together.
            if (Cam.HasFeature(enUniFeature.UniFeatureGamma))
            {
                try
                {
                    if (Gamma_On)
                    {
                        Cam.SetFeatureStatus(enUniFeature.UniFeatureGamma, enUniFeatureState.UniFeatureStateReadWrite);

                        a_CameraParameters.Gamma_Enabled = true;
                    }
                    else
                    {
                        Cam.SetFeatureStatus(enUniFeature.UniFeatureGamma, enUniFeatureState.UniFeatureStateReadOnly);

                        a_CameraParameters.Gamma_Enabled = false;
                    }
                   

                }
                catch (Exception e)
                {

                    ShowException(e, GetLastErrorMessage());
                }
            }

           


        }


        /// <summary>
        /// Inside the inclusive [GammaMin, GammaMax] range, the camera receives the value truncated
        /// to uint, so 2.2 becomes 2, while a_CameraParameters.Gamma keeps the float that was
        /// passed in.
        /// </summary>
        public override void m_SetGamma(int CameraIndex, float Gamma)
        {
            // check for gamma feature
            // Null-Pointer exception if off
            // check if out of bounds !
            if (Cam.HasFeature(enUniFeature.UniFeatureGamma) && Gamma >= a_CameraParameters.GammaMin && Gamma <= a_CameraParameters.GammaMax)
            {
               
                try
                {

                    
                    /*
                     * Set actual Value
                     */
                    Cam.SetFeatureValue(enUniFeature.UniFeatureGamma, (uint)Gamma);

                    // update local parameters
                    a_CameraParameters.Gamma = Gamma;



                }
                catch (Exception e)
                {

                    ShowException(e, GetLastErrorMessage());
                }
            }
           
            
           
        }



        /// <summary>
        /// Only 8 and 12 change anything; any other depth leaves both the string and the mode as
        /// they were. The PixelFormat string is what SetupGrab and Grab read later to pick the grab
        /// mode and the bytes per pixel.
        /// </summary>
        public override void m_SetPixelDepth(int CameraIndex, int PixelDepth)
        {


            /**
             * PixelDepth can only be set to 8 or 12 Bit.
             */
            if (PixelDepth == 8)
            {
                try
                {
                    a_CameraParameters.PixelFormat = "Mono8";
                    Cam.CurFreeMode.ColorCode = enUniColorCode.UniColorMONO_08;
                }
                catch (Exception e)
                {

                    ShowException(e, GetLastErrorMessage());
                }
            }
            if (PixelDepth == 12)
            {
                a_CameraParameters.PixelFormat = "Mono12";
                Cam.CurFreeMode.ColorCode = enUniColorCode.UniColorMONO_12;
            }



            return;





        }

        public override void m_SetFrameRateEnabled(int CameraIndex, bool FrameRateEnabled)
        {
        }

        public override void m_SetFrameRate(int CameraIndex, float FrameRate)
        {


            if (FrameRate <= a_CameraParameters.AcquisitionFrameRateAbsMax
                && FrameRate >= a_CameraParameters.AcquisitionFrameRateAbsMin)
            {

            }

        }

        public override void m_UpdateResultingFrameRate(int CameraIndex)
        {
            try
            {
               
                // The resulting rate is read from the camera's FixedFps value rather than computed
                // here.
                a_CameraParameters.AcquisitionResultingFrameRateAbs = Cam.FixedFps;
            }
            catch (Exception e)
            {

                ShowException(e, GetLastErrorMessage());
            }
        }

        /// <summary>
        /// An estimate of bytes per frame: 1 byte per pixel for "Mono8" and 2 for any other format,
        /// times Height times Width. For example, 1024 × 768 in Mono12 gives 1,572,864.
        /// </summary>
        public override double m_GetBandwidth(int CameraIndex)
        {

            // no methode to get actuale bandwidth 
            try
            {
                int temp = 1;
                if (a_CameraParameters.PixelFormat == "Mono8")
                {
                    temp = 1;
                }
                else
                {
                    temp = 2;
                }

                return temp * a_CameraParameters.Height * a_CameraParameters.Width;

            }
            catch (Exception e)
            {

                ShowException(e, GetLastErrorMessage());
                return 0.0;
            }
        }

        public override void m_GetPixelClockLimits(int CameraIndex)
        {
        }

        public override double m_GetBufferUnderun(int CameraIndex)
        {
            // Returns the cached Bandwidth field without asking the camera.
            return a_CameraParameters.Bandwidth;
        }

        public override double m_GetPixelClock(int CameraIndex)
        {
            return 0;
        }

        public override void m_SetPixelClock(int CameraIndex, int PixelClock)
        {
        }

        public override void m_SetIDSShutterMode(int CameraIndex, int ShutterMode)
        {

        }



        /// <summary>
        /// A width in the inclusive range [WidthMin, WidthMax] is stored as both AOI_X and Width.
        /// It reaches the camera only at the next SetupGrab, and out-of-range values are ignored.
        /// </summary>
        public override void m_Set_AOI_X(int CameraIndex, long AOI_X)
        {


            if (AOI_X >= a_CameraParameters.WidthMin && AOI_X <= a_CameraParameters.WidthMax)
            {

                try
                {

                    a_CameraParameters.AOI_X = AOI_X;

                    a_CameraParameters.Width = AOI_X;

                }
                catch (Exception e)
                {

                    ShowException(e, GetLastErrorMessage());
                }
            }
        }

        /// <summary>
        /// The vertical counterpart of m_Set_AOI_X: an accepted height is stored as AOI_Y and
        /// Height and applied at the next SetupGrab.
        /// </summary>
        public override void m_Set_AOI_Y(int CameraIndex, long AOI_Y)
        {
            if (AOI_Y >= a_CameraParameters.HeightMin && AOI_Y <= a_CameraParameters.HeightMax)
            {
                try
                {
                    a_CameraParameters.AOI_Y = AOI_Y;


                    a_CameraParameters.Height = AOI_Y;

                }
                catch (Exception e)
                {

                    ShowException(e, GetLastErrorMessage());
                }
            }
        }

        public override void m_Set_AOI_Rectangle()
        {
            if (this.a_CameraParameters.AOI_X >= this.a_CameraParameters.WidthMin && this.a_CameraParameters.AOI_X <= this.a_CameraParameters.WidthMax
                            && this.a_CameraParameters.AOI_Y >= this.a_CameraParameters.HeightMin && this.a_CameraParameters.AOI_Y <= this.a_CameraParameters.HeightMax
                            && this.a_CameraParameters.AoI_PosX >= 0 && this.a_CameraParameters.AoI_PosX >= 0 && this.a_CameraParameters.AoI_PosX + this.a_CameraParameters.AOI_X <= this.a_CameraParameters.SensorWidth
                            && this.a_CameraParameters.AoI_PosY + this.a_CameraParameters.AOI_Y <= this.a_CameraParameters.SensorHeight)
            {

            }
        }


        public override void m_DisableAoIcenterMode()
        {
        }


        /// <summary>
        /// Accepted only when supported and not above BinningXMax. A request of 3 is stored as 4,
        /// and that stored value is what SetupGrab matches against mode.HorizontalDecimation.
        /// </summary>
        public override void m_Set_BinningX(int CameraIndex, long BinX)
        {
            //bin in x direction
                if (BinX <= a_CameraParameters.BinningXMax && a_CameraParameters.BinninXSupported)
                {
                    try
                    {

                        a_CameraParameters.BinningX = BinX;
                        if (a_CameraParameters.BinningX == 3)
                        {
                            a_CameraParameters.BinningX = 4;
                        }
                        // The maximum width shrinks to the sensor width divided by the bin and is
                        // truncated. For example, a 1600-pixel sensor with a request of 3, stored
                        // as 4, gives 400, and an AOI_X of 640 is then clamped to 400.
                        a_CameraParameters.WidthMax = (long)System.Math.Truncate((float)(a_CameraParameters.SensorWidth / (float)a_CameraParameters.BinningX));

                        //max size changes, so aoi size will be recalculated 
                        if (a_CameraParameters.AOI_X > a_CameraParameters.WidthMax)
                        {
                            a_CameraParameters.AOI_X = a_CameraParameters.WidthMax;
                        }
                    }
                    catch (Exception e)
                    {

                        ShowException(e, GetLastErrorMessage());

                    }
                }
            
        }

        /// <summary>
        /// Same rules as m_Set_BinningX on the vertical axis, including storing 3 as 4 for the
        /// SetupGrab mode match.
        /// </summary>
        public override void m_Set_BinningY(int CameraIndex, long BinY)
        {
            //bin in y direction
                if (BinY <= a_CameraParameters.BinningYMax && a_CameraParameters.BinninYSupported)
                {
                    try
                    {

                        a_CameraParameters.BinningY = BinY;

                        if (a_CameraParameters.BinningY == 3)
                        {
                            a_CameraParameters.BinningY = 4;
                        }
                        // For example, a 1200-line sensor with bin 2 gives a HeightMax of 600, and
                        // any larger AOI_Y is lowered to 600.
                        a_CameraParameters.HeightMax = (long)System.Math.Truncate((float)(a_CameraParameters.SensorHeight / (float)a_CameraParameters.BinningY));
                        //max size changes, so aoi size will be recalculated 
                        if (a_CameraParameters.AOI_Y > a_CameraParameters.HeightMax)
                        {
                            a_CameraParameters.AOI_Y = a_CameraParameters.HeightMax;
                        }

                    }
                    catch (Exception e)
                    {

                        ShowException(e, GetLastErrorMessage());
                    }
                }
            
        }

        public override void m_GetCameraTemp(int CameraIndex)
        {
        }

        public override int m_GetCameraBlack(int CameraIndex)
        {
          
            // Reads the live value from the camera rather than the cache. 9999 is returned instead
            // of throwing when the feature is missing.
            if (Cam.HasFeature(enUniFeature.UniFeatureBlackLevel))
            {
                return (int) Cam.GetFeatureValue(enUniFeature.UniFeatureBlackLevel);
            }
            else
            {
                return 9999;
            }
        }

        public override void m_SetLogMode(int CameraIndex, bool Mode)
        {
        }

        public override void m_SetLogValue(int CameraIndex, int Value)
        {
        }

        public override void m_SetGainBoost(int CameraIndex, bool Value)
        {
        }

        public override void m_SetHotPixelCorrection(int CameraIndex, bool Value, int Mode)
        {
        }

        public override int m_GetOptimalPixelClock(int CameraIndex)
        {
            return 0;
        }

        /// <summary>
        /// Indexes the current camera list, so an index outside it throws and lands in the catch.
        /// It opens the camera, then fills a_CameraParameters. It returns false on success as well
        /// as on failure, so callers learn the outcome from IsOpen.
        /// </summary>
        public Boolean m_OpenCamera(int CameraIndex)
        {
            try
            {
                
                // get cameras
                UniCamera[] CamInfos = AlliedVisionTech.UniControlNet.UniControl.GetCameras();
                // open camera
                Cam = CamInfos[CameraIndex];
                Cam.Open();

                // get parameters
                m_GetCameraParameters(CameraIndex);

                // m_GetCameraParameters catches its own exceptions, so m_open is set whenever
                // Cam.Open succeeded, even if some parameter reads failed.
                m_open = true;    

                return false;
               
            }
            catch (Exception e)
            {


                ShowException(e, GetLastErrorMessage());
                return false;

            }

          

        }

        /// <summary>
        /// Only clears m_open and returns false. Close is the method that calls Cam.Close.
        /// </summary>
        public Boolean m_CloseCamera(int CameraIndex)
        {
            try
            {
                
                m_open = false;

                return false;
            }
            catch (Exception e)
            {


                ShowException(e, GetLastErrorMessage());
                return false;

            }
        }

        private string GetLastErrorText()
        {
            return "";
        }

        private void UpdateLastError()
        {
            // Replaces any pending text with the current result of GetLastErrorText.
            m_lastError = GetLastErrorText();
        }


        protected void OnDeviceOpenedEvent()
        {

            // The flag is set before the event is raised, so handlers see IsOpen as true.
            m_open = true;
            if (DeviceOpenedEvent != null)
            {
                DeviceOpenedEvent();
            }
        }

        protected void OnDeviceClosingEvent()
        {
            // The flag is cleared before handlers run, which is why Close reads IsOpen first.
            m_open = false;
            if (DeviceClosingEvent != null)
            {
                DeviceClosingEvent();
            }
        }

        protected void OnDeviceClosedEvent()
        {
            m_open = false;
            if (DeviceClosedEvent != null)
            {
                DeviceClosedEvent();
            }
        }

        protected void OnGrabbingStartedEvent()
        {
            if (GrabbingStartedEvent != null)
            {
                GrabbingStartedEvent();
            }
        }


        protected void OnImageReadyEvent()
        {
            if (ImageReadyEvent != null)
            {
                ImageReadyEvent();
            }
        }

        /// <summary>
        /// Called by the library's frame-ready callback. The PID argument is not used, and
        /// ImageReadyEvent is raised directly.
        /// </summary>
        protected void OnFrameReadyEvent(uint PID)
        {
            ImageReadyEvent();
        }

        /// <summary>
        /// Each dropped frame adds one to LostFrames, raises LostFrameEvent, then adds one to
        /// GrabError.
        /// </summary>
        protected void OnFrameDropped(uint frameNr)
        {
            LostFrames++;
            LostFrameEvent();
            GrabError++;
        }


        protected void OnGrabbingStoppedEvent()
        {
            if (GrabbingStoppedEvent != null)
            {
                GrabbingStoppedEvent();
            }
        }

        /// <summary>
        /// A removal is reported only while the camera is open and no grab is flagged as in
        /// progress. In any other case the notification is dropped and not retried.
        /// </summary>
        protected void OnDeviceRemovedEvent()
        {
            if (m_open)
            {
                if (GrabInProgress)
                {
                    return;
                }

                DeviceRemovedEvent();
            }
        }

        /// <summary>
        /// Frame errors are counted exactly like dropped frames, so the two cannot be told apart
        /// from the counters.
        /// </summary>
        protected void OnFrameError(uint PID)
        {
            LostFrames++;
            LostFrameEvent();
            GrabError++;

        }


        public override Boolean IsOpen()
        {
            return m_open;
        }

        public override void m_Open(uint index)
        {
            // The uint index is cast to int, and the boolean result of m_OpenCamera is discarded.
            this.m_OpenCamera((int)index);
        }

        /// <summary>
        /// The closing event clears m_open, so whether the camera was open is read before it.
        /// </summary>
        public override void Close()
        {
            bool wasOpen = IsOpen();
            OnDeviceClosingEvent();

            if (wasOpen)
            {
               
                Cam.Close();
            }
        }

        public override void OneShot()
        {
            if (m_open)
            {
                // ImageReady is cleared so a caller polling it sees true only when this grab's
                // Grab sets it. Unlike ContinuousShot, this does not check m_grabThreadRun before
                // starting a worker.
                ImageReady = false;
                m_numberOfBuffersUsed = 1;
                m_grabOnce = true;
                m_grabThreadRun = true;
                // The worker runs Grab, which performs its own SetupGrab, a single frame read and
                // the unpack.
                m_grabThread = new Thread(new ThreadStart(this.Grab));
                m_grabThread.Start();
                m_grabThread.Name = "AVT Grab Thread"; 
            }
        }

     

        public override void ContinuousShot()
        {

            // Starts only when the camera is open and no worker is flagged as running.
            if (m_open && m_grabThreadRun == false)
            {
                m_grabOnce = false;

                // SetupGrab rethrows preparation failures, so they reach this method's caller
                // after being reported. Grab then runs SetupGrab again, so the grab is prepared
                // twice on this path.
                SetupGrab();

                if (TriggerActive)
                {
                    // With a trigger active, Grab runs on the calling thread and blocks until a
                    // frame arrives or GrabWaitingDelay expires. m_grabThreadRun is not set on
                    // this path.
                    Grab();
                }

                else
                {
                    m_grabThreadRun = true;
                    m_grabThread = new Thread(new ThreadStart(this.Grab));
                    m_grabThread.Start();
                    m_grabThread.Name = "AVT Grab Thread";

                }

            }
        }

        public override void Stop()
        {


            // This branch is taken when no worker is flagged as running. Grab clears
            // m_grabThreadRun when it ends, so the else branch is used only while a worker runs.
            if (m_open && !m_grabThreadRun)
            {
                // We are not set up for continuous grabbing but a grab is in progress
                // wait for it to stop
                try
                {
                    // Stops the library grab without touching any thread.
                    Cam.GrabStop(enUniStopOption.UniStopByFrameCount);

                }
                catch (Exception e)
                {

                    ShowException(e, GetLastErrorMessage());
                }
            }

            else if ( m_open && m_grabThread.IsAlive)
            {
                // Grab never reads the flag, so Join waits until the current GrabNativeImageEx
                // call returns or times out, and only then is the library grab stopped.
                m_grabThreadRun = false;
                m_grabThread.Join();

                try
                {
                    Cam.GrabStop(enUniStopOption.UniStopByFrameCount);

                }
                catch (Exception e)
                {

                    ShowException(e, GetLastErrorMessage());
                }

            }
        }

        /// <summary>
        /// Get the next image containing the image to display
        /// </summary>
        /// <returns>
        /// The next image containing the image to display
        /// and null in case of failure
        /// </returns>
        public override ImageCam GetCurrentImage()
        {

            // Returns the oldest queued image without removing it, or null when the queue is
            // empty. Call ReleaseImage to move on to the next entry.
            lock (m_lockObject)
            {
                if (m_grabbedBuffers.Count > 0)
                {
                    return m_grabbedBuffers[0].ImageData;
                }
            }

            return null;
        }

        public byte[] GetRawBuffer()
        {
            // Same queue entry as GetCurrentImage, returning its raw bytes.
            lock (m_lockObject)
            {
                if (m_grabbedBuffers.Count > 0)
                {
                    return m_grabbedBuffers[0].RawBuffer;
                }
            }

            return null;
        }




        /// <summary>
        /// Release the image and free the memory buffer
        /// </summary>
        public override bool ReleaseImage()
        {
            lock (m_lockObject)
            {
                if (m_grabbedBuffers.Count > 0)
                {
                    // Removes the oldest entry. The result is true when one was removed and false
                    // when the queue was already empty.
                    m_grabbedBuffers.RemoveAt(0);

                    return true;
                }
            }

            return false;
        }

        public override String GetLastErrorMessage()
        {
            // Pending text is refreshed only when none is stored. The value returned is cleared,
            // so a second call does not return it again.
            if (m_lastError.Length == 0)
            {
                UpdateLastError();
            }
            String tmp = m_lastError;
            m_lastError = "";

            return tmp;
        }

        //AVT Camera
        public override void m_SetExternalTriggerMode(int Count, bool TriggerMode)
        {
            // Mode 0 = line
            try
            {
                // The input pin and trigger settings are read, changed and assigned back through
                // the indexer and the property, then Update is called. TriggerMode is used only as
                // the invert setting.
                InputCtrlInfo IOinfo = Cam.InputPin[0];
                IOinfo.InputMode = enInputMode.UniInputModeTriggerActivationExposureActive;
                Cam.InputPin[0] = IOinfo;

                TriggerCtrlInfo ctrlInfo = Cam.Trigger;
                ctrlInfo.Mode = 0;  // line/io trigger
                ctrlInfo.Active = true;
                ctrlInfo.Invert = TriggerMode; // if set true trigger is inverted 
                Cam.Trigger = ctrlInfo;
                Cam.Trigger.Update();

                // This flag is what makes ContinuousShot grab inline instead of on a worker.
                TriggerActive = true;

            }
            catch (Exception e)
            {

                ShowException(e, GetLastErrorMessage());
            }
        }

        public override void m_DisableExternalTriggerMode()
        {
            
                // Mode 0 = line
                try
                {
                    InputCtrlInfo IOinfo = Cam.InputPin[0];
                    IOinfo.InputMode = enInputMode.UniInputModeTriggerActivationExposureActive;
                    Cam.InputPin[0] = IOinfo;

                    TriggerCtrlInfo ctrlInfo = Cam.Trigger;
                    ctrlInfo.Mode = 0;  // line/io trigger
                    // The second assignment replaces the first, so the trigger is written with
                    // Mode 15 and Active false. The input pin is left in the same mode the enable
                    // path sets.
                    ctrlInfo.Mode = 15;  // normal image taking with no trigger
                    ctrlInfo.Active = false;
                    Cam.Trigger = ctrlInfo;
                    Cam.Trigger.Update();

                    TriggerActive = false;

                }
                catch (Exception e)
                {

                    ShowException(e, GetLastErrorMessage());
                }
           
        }

        public override void m_SetExternalOutputTriggerExposureActive()
        {
            try
            {
                // Here the output mode is set directly on the object returned by the pin indexer,
                // with no assign-back step like the input pin uses.
                Cam.OutputPin[0].OutputMode = enOutputMode.UniOutputModeExposureActive;
            }
            catch (Exception e)
            {

                ShowException(e, GetLastErrorMessage());
            }
        }

        public override void m_SetExternalOutputTriggerSoftwareTrigger()
        {
            try
            {
                Cam.OutputPin[0].OutputMode = enOutputMode.UniOutputModeSoftwareTrigger;
            }
            catch (Exception e)
            {

                ShowException(e, GetLastErrorMessage());
            }
        }

        public override void m_SetExternalTriggerOn()
        {
            try
            {
                // Drives the state of output pin 0 and updates no cached field.
                Cam.OutputPin[0].State = true;
            }
            catch (Exception e)
            {

                ShowException(e, GetLastErrorMessage());
            }
        }

        public override void m_SetExternalTriggerOff()
        {
            try
            {
                Cam.OutputPin[0].State = false;
            }
            catch (Exception e)
            {

                ShowException(e, GetLastErrorMessage());
            }
        }

        // end AVT Camera
        #endregion


        #region "Methods/Action"


        protected void Open()
        {
            // Does not open the camera. It only sets m_open and raises DeviceOpenedEvent through
            // OnDeviceOpenedEvent.
            OnDeviceOpenedEvent();
        }

        protected void SetupGrab()
        {
            
            // Entries from a previous run are dropped before the new grab is prepared.
            lock (m_lockObject)
            {
                // Clear all previously allocated ringbuffers
                m_grabbedBuffers.Clear();
            }
            
            // This local shares the field's name. It starts as a new FreeMode and is replaced only
            // by a matching CL mode, so on other interfaces, or when nothing matches, the default
            // mode is used with just Width and Height set.
            FreeMode Mode;
            Mode = new FreeMode();

            FreeMode[] modes = Cam.FreeModes;


            enUniColorCode GrabColorCode;


            // Any PixelFormat other than exactly "Mono8" asks for MONO_12.
            if (a_CameraParameters.PixelFormat == "Mono8")
            {
                GrabColorCode = enUniColorCode.UniColorMONO_08;

            }
            else
            {
                GrabColorCode = enUniColorCode.UniColorMONO_12;

            }

            if (Cam.InterfaceType == enUniInterfaceType.UniInterfaceCL)
            {


                // The first mode whose two decimations equal the cached BinningX and BinningY and
                // whose color code matches is used. Because the binning setters store a request of
                // 3 as 4, such a mode must report a decimation of 4.
                foreach (FreeMode mode in modes)
                {
                    // set the correct mode with binning and mono depth
                    if (mode.HorizontalDecimation == a_CameraParameters.BinningX && mode.VerticalDecimation == a_CameraParameters.BinningY
                            && mode.ColorCode == GrabColorCode)
                    {
                        Mode = mode;

                        break;
                    }


                }
            }

            // set the actual dimensions

            Cam.Aoi.Left = (uint)a_CameraParameters.AoI_PosX;
            // The AOI setters only cache values, so this is the point where position and size
            // reach the camera. They are cast to uint here.
            Cam.Aoi.Top = (uint)a_CameraParameters.AoI_PosY;
            Cam.Aoi.Width = (uint)a_CameraParameters.AOI_X;
            Cam.Aoi.Height = (uint)a_CameraParameters.AOI_Y;

            // The chosen mode gets the AOI size as well, so its dimensions agree with Cam.Aoi.
            Mode.Height = (uint)a_CameraParameters.AOI_Y;
            Mode.Width = (uint)a_CameraParameters.AOI_X;


            UniFormat = new UniTransportFormatInfo();
            UniFormat.Alignment = enUniAlignment.UniAlignmentLeft;


            // number of buffers
            uint nBuffer = NUM_BUFFERS;
            // nBuffer, x, y and timeout are passed by ref and may come back changed. None of them
            // is read after the call.
            uint timeout = 1000;  // in ms

            uint x = (uint)a_CameraParameters.AoI_PosX;
            uint y = (uint)a_CameraParameters.AoI_PosY;

            try
            {
                Cam.PrepareFreeGrab(Mode, ref nBuffer, ref x, ref y, ref timeout);
            }

            catch (Exception e)
            {

                ShowException(e, GetLastErrorMessage());
                // The failure is reported here and then rethrown, so Grab and ContinuousShot stop
                // at this point.
                throw;
            }

          

        }

        protected void Grab()
        {
                // Raised before any setup, so GrabbingStartedEvent handlers run even when
                // preparation then fails.
                OnGrabbingStartedEvent();

                LostFrames = 0;
                TimeOut = 0;
                GrabError = 0;

                try
                {

                    // Any exception from here on reaches the outer catch. A failure in SetupGrab
                    // or GrabNativeImageEx is therefore reported once where it happens and again
                    // by that catch.
                    SetupGrab();

                

                LostFrames = 0;


                int CamPixelDepth = 1;
                buffer = new byte[a_CameraParameters.AOI_X * a_CameraParameters.AOI_Y];

               // Only these two names use two bytes per pixel. For example, 640 × 480 in Mono12
               // gives a 614,400-byte rawbuffer, and "Mono8" gives 307,200.
               if (a_CameraParameters.PixelFormat == "Mono12" || a_CameraParameters.PixelFormat == "Mono16")
               {
                   CamPixelDepth = 2;
               }
               rawbuffer = new byte[a_CameraParameters.AOI_X * a_CameraParameters.AOI_Y * CamPixelDepth];

                try
                {
                    // estimate grab timeout based on exposure
                    if (!a_CameraParameters.ExposureAuto)
                    {
                        // With fixed exposure, the timeout is the larger of twice the exposure
                        // value and 2000 divided by the frame rate. For example, exposure 300 and
                        // rate 10 give max(600, 200) = 600.
                        GrabWaitingDelay = Math.Max((uint)(a_CameraParameters.ExposureTimeAbs * 2.0), (uint)(2000.0 / a_CameraParameters.AcquisitionFrameRateAbs));
                    }                
                    else
                    {
                        // With auto exposure, the timeout is the exposure maximum plus 1000. For
                        // example, a maximum of 60000 gives 61000.
                        GrabWaitingDelay = (uint)(a_CameraParameters.ExposureTimeAbsMax + 1000.0);
                    }

                    // Blocks until the frame fills rawbuffer or the delay runs out.
                    Cam.GrabNativeImageEx(rawbuffer, UniFormat, GrabWaitingDelay);

                }
                catch (Exception e)
                {

                    ShowException(e, GetLastErrorMessage());
                    throw;
                }


                // Events are raised in this order: CameraReadingEvent after the frame arrives,
                // CameraDownloadingEvent after unpacking, then ImageReadyEvent. ImageReady becomes
                // true only after ImageReadyEvent handlers return.
                CameraReadingEvent();

                // The date and time parts are zero-padded text. For example, day 5 becomes "05",
                // millisecond 42 becomes "0042", and the year has four digits.
                this.ImageData = new ImageCam(
                  (int)a_CameraParameters.AOI_X,
                  (int)a_CameraParameters.AOI_Y,
                  buffer,
                  false,
                    rawbuffer,
                  String.Format("{0:00}", System.DateTime.Now.Day),
                  String.Format("{0:00}", System.DateTime.Now.Month),
                  String.Format("{0:0000}", System.DateTime.Now.Year),
                   String.Format("{0:00}", System.DateTime.Now.Hour),
		           String.Format("{0:00}", System.DateTime.Now.Minute),
		           String.Format("{0:00}", System.DateTime.Now.Second),
		           String.Format("{0:0000}", System.DateTime.Now.Millisecond),
                  (System.DateTime.Now.Ticks).ToString()

                );

                // The image array is built as int[AOI_X, AOI_Y], width first, so it is indexed by
                // column and then row. With two bytes per pixel each value is the little-endian
                // 16-bit word, the sample aligned left.
                this.imagearray = Array.CreateInstance(typeof(int), new Int64[] { a_CameraParameters.AOI_X, a_CameraParameters.AOI_Y });


                Int64 X = 0;
                Int64 Y = 0;
                // The loop relies on rawbuffer holding exactly AOI_X × AOI_Y × CamPixelDepth
                // bytes, so i + 1 is always in range when two bytes are read.
                for (int i = 0; i < rawbuffer.Length; i += CamPixelDepth)
                {
                    // Row-major walk over the pixels of rawbuffer: the quotient is the row (Y) and
                    // the remainder the column (X), so with AOI_X = 640, pixel 1300 gives Y = 2 and
                    // X = 20. imagearray is indexed [X, Y].
                    Y = Math.DivRem(i / CamPixelDepth, a_CameraParameters.AOI_X, out X);
                    // With two bytes per pixel, bytes 0x30 then 0x12 give 0x1230, which is 4656.
                    // With one byte the value is the byte itself.
                    imagearray.SetValue((CamPixelDepth == 2 ? rawbuffer[i] | rawbuffer[i + 1] << 8 : rawbuffer[i]), X,Y);
                }

                CameraDownloadingEvent();
                // The grab is done, so a new one may be started from here on.
                m_grabThreadRun = false;
                this.ImageReadyEvent();
                ImageReady = true;

                }
                catch (Exception e)
                {
                    GetLastErrorText();

                    ShowException(e, GetLastErrorMessage());

                    // CleanUpGrab stops the library grab. Anything it throws is swallowed, and
                    // GrabInProgress is cleared whenever CleanUpGrab returns.
                    try
                    {
                        CleanUpGrab();
                        GrabInProgress = false;
                    }
                    catch
                    {

                    }

                    m_grabThreadRun = false;
                    // GrabbingStoppedEvent is raised only on this failure path. A successful grab
                    // ends with ImageReadyEvent instead.
                    OnGrabbingStoppedEvent();
                    return;
                }

        }

        /// <summary>
        /// get last taken image
        /// </summary>
        /// <returns></returns>
        public override object m_GetLastImageArray()
        {

            // Returns the array object itself. The next grab assigns a new array to the field, so
            // a reference taken earlier keeps the older frame.
            if (this.imagearray != null)
            {
                return this.imagearray;
            }
            else
            {
                // Thrown before any grab has succeeded, listing the exposure and AOI values that
                // will be used for the next attempt.
                throw new Exception("Error, imagearray null, exposure time :" + a_CameraParameters.ExposureTimeAbs.ToString()
                    + " Width : " + a_CameraParameters.AOI_X.ToString()  + " height : " + a_CameraParameters.AOI_Y.ToString() 
                    + " OffsetX : " + a_CameraParameters.AoI_PosX.ToString() + " OffsetY : " + a_CameraParameters.AoI_PosY.ToString());
            }
        }

            /// <summary>
            /// Move the grabbed data into a ringbuffer so that they can be taken out of this buffer if requested
            /// </summary>
       protected void EnqueueTakenImage()
        {
            
            
                lock (m_lockObject)
                {
                    // Below NUM_BUFFERS (25) entries, CurrentgrabResult is appended and
                    // ImageReadyEvent is raised. At 25 the frame is counted as lost instead.
                    // Handlers run while m_lockObject is held; a call back into GetCurrentImage or
                    // ReleaseImage from the same thread re-enters the lock, because Monitor locks
                    // are reentrant.
                    if (m_grabbedBuffers.Count < NUM_BUFFERS)
                    {
                        m_grabbedBuffers.Add(this.CurrentgrabResult);
                        this.OnImageReadyEvent();
                    }
                    else
                    {
                        this.LostFrames++;
                        LostFrameEvent();
                    }
                }
            
        }

        /// <summary>
        /// Clean up after a grab has finished
        /// </summary>
        protected void CleanUpGrab()
        {
            // Release frame grabber resources
            try
            {
                // GrabInProgress is cleared only when GrabStop succeeds. On failure the exception
                // is reported and not rethrown, so callers continue.
                Cam.GrabStop(enUniStopOption.UniStopByFrameCount);
                GrabInProgress = false;
            }

            catch (Exception e)
            {
                ShowException(e, GetLastErrorMessage());
            }
        }

        #endregion
    }
}
