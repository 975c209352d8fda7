/*
 * Gives the server's windows their images by name from the embedded resource set
 * "ASCOM.TorlaRio.Properties.Resources". Each image property passes its own name to Get, which
 * reads the entry through the shared ResourceManager and casts it. A name that is absent from the
 * set yields null rather than an image.
 */
namespace ASCOM.TorlaRio.Properties
{
    /// <summary>The images of the server's windows (Resources.resx: blank placeholders).</summary>
    internal class Resources
    {
        static System.Resources.ResourceManager resourceMan;

        /// <summary>
        /// The manager is built on the first read and kept in resourceMan for every later read.
        /// </summary>
        internal static System.Resources.ResourceManager ResourceManager =>
            resourceMan ?? (resourceMan = new System.Resources.ResourceManager("ASCOM.TorlaRio.Properties.Resources", typeof(Resources).Assembly));

        /// <summary>
        /// The cast means an entry stored as something other than a Bitmap throws
        /// InvalidCastException. A missing entry passes through as null.
        /// </summary>
        static System.Drawing.Bitmap Get(string name) => (System.Drawing.Bitmap)ResourceManager.GetObject(name);

        internal static System.Drawing.Bitmap AM5_logo_128x128 => Get("AM5_logo_128x128");
        internal static System.Drawing.Bitmap ASCOM => Get("ASCOM");
        internal static System.Drawing.Bitmap Arrow_Up_Day => Get("Arrow_Up_Day");
        internal static System.Drawing.Bitmap Arrow_Down_Day => Get("Arrow_Down_Day");
        internal static System.Drawing.Bitmap Arrow_Left_Day => Get("Arrow_Left_Day");
        internal static System.Drawing.Bitmap Arrow_Right_Day => Get("Arrow_Right_Day");
        internal static System.Drawing.Bitmap Arrow_UpLeft_Day => Get("Arrow_UpLeft_Day");
        internal static System.Drawing.Bitmap Arrow_UpRight_Day => Get("Arrow_UpRight_Day");
        internal static System.Drawing.Bitmap Arrow_DownLeft_Day => Get("Arrow_DownLeft_Day");
        internal static System.Drawing.Bitmap Arrow_DownRight_Day => Get("Arrow_DownRight_Day");
        internal static System.Drawing.Bitmap Stop => Get("Stop");
        internal static System.Drawing.Bitmap CircleGray => Get("CircleGray");
        internal static System.Drawing.Bitmap CircleGreen => Get("CircleGreen");
        internal static System.Drawing.Bitmap Topping => Get("Topping");
        internal static System.Drawing.Bitmap ToppingCancel => Get("ToppingCancel");
        internal static System.Drawing.Bitmap topHover => Get("topHover");
        internal static System.Drawing.Bitmap nTopHover => Get("nTopHover");
        internal static System.Drawing.Bitmap search => Get("search");
    }
}
