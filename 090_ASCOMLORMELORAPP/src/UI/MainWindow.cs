using System;
using System.IO;
using System.Threading;
using System.Windows;
using ASCOM.LORMELOR.APP.Classes;
using ASCOM.Utilities;

namespace ASCOM.LORMELOR.APP
{
    /// <summary>
    /// The window that the driver shows on its own thread while it is connected: the guider panel of the model that the
    /// settings name (MG2 or MG3), with the log and settings windows made beside it. The driver's and the settings
    /// window's dithering calls go on to the panel.
    /// </summary>
    public class MainWindow : Window
    {
        internal static UI.Logger logger, L;
        internal static UI.Settings S;
        internal static Window A;
        internal static int ImageCounter;
        internal static string LogPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LORMELOR.APP", "Logs");
        internal static TraceLogger tl;

        internal bool ExposureRunning;
        private bool _DitheringTempDisabled;
        private readonly UI.MG2.Controls MG2;
        private readonly UI.MG3.Controls MG3;

        public MainWindow(TraceLogger tl)
        {
            MainWindow.tl = tl;
            L = logger = new UI.Logger();
            S = new UI.Settings(this);
            if (Settings.Default.Model == "MG2")
                Content = MG2 = new UI.MG2.Controls();
            else
                Content = MG3 = new UI.MG3.Controls();
            Title = "LORMELOR.APP";
            SizeToContent = SizeToContent.WidthAndHeight;
            PreviewKeyDown += (s, e) => { if (MG2 != null) MG2.SendKeyDown = e.Key; else MG3.SendKeyDown = e.Key; };
            PreviewKeyUp += (s, e) => { if (MG2 != null) MG2.SendKeyUp = e.Key; else MG3.SendKeyUp = e.Key; };
            // Shown once this window is up: a window open before ShowDialog stays disabled while it runs.
            Loaded += (s, e) => { if (Settings.Default.ShowLogWindowOnStartUp) L.Show(); };
            Closed += (s, e) => { MG2?.Close(); MG3?.Close(); };
        }

        internal bool DeviceConnected => MG2?.Connected ?? MG3.Connected;

        /// <summary>
        /// The panel's dither settings as the driver counts them: enable is 255 while dithering is on (MG3 reports it so;
        /// MG2's Enabled state is given as 255), period the frames between dithers (MG2 has none, so 0: every frame).
        /// </summary>
        internal mg_dithparams DitherParams
        {
            get
            {
                if (MG2 != null)
                    return new mg_dithparams { enable = MG2.DitherParams.enable == mg2_ditheringstate.Enabled ? 255 : 0 };
                mg3_dithparams p = MG3.DitherParams;
                return new mg_dithparams { enable = p.enable, period = p.period };
            }
        }

        internal bool DitheringTempDisabled
        {
            get => _DitheringTempDisabled;
            set
            {
                _DitheringTempDisabled = value;
                MG2?.ToggleDitheringTempDisabled(value);
                MG3?.ToggleDitheringTempDisabled(value);
            }
        }

        internal void Dither()
        {
            if (MG2 != null)
            {
                MG2.StartDitheringAnimation();
                MG2.Dither();
                MG2.StopDitheringAnimation();
                return;
            }
            MG3.StartDitheringAnimation(this);
            MG3.Dither();
            MG3.StopDitheringAnimation(this);
        }

        /// <summary>
        /// Waits the settle time, in seconds, for the guider to settle after a dither.
        /// </summary>
        internal void SettleGuiding(int Seconds)
        {
            Thread.Sleep(Seconds * 1000);
        }

        internal void SetDithering()
        {
            MG2?.SetDithering();
            MG3?.SetDithering();
        }

        internal void IncreaseDitheringDiameter()
        {
            MG2?.IncreaseDitheringDiameter();
            MG3?.IncreaseDitheringDiameter();
        }

        internal void DecreaseDitheringDiameter()
        {
            MG2?.DecreaseDitheringDiameter();
            MG3?.DecreaseDitheringDiameter();
        }

        // The diameter and the frames between dithers are set on MG3 only; MG2's panel only steps its diameter.
        internal void SetDitheringDiameter(double Diameter)
        {
            MG3?.SetDitheringDiameter(Diameter);
        }

        internal void DitherAfterNExposures(bool Decrease)
        {
            if (Decrease)
                MG3?.DecreaseDitheringExposures();
            else
                MG3?.IncreaseDitheringExposures();
        }

        internal void SetDitherAfterNExposures(int Exposures)
        {
            MG3?.SetDitheringExposures(Exposures);
        }
    }
}
