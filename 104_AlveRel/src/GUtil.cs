/*
 * Shared helpers: localized text through an i18n instance prefixed with ASCOM.AlveRel., PNG images
 * from embedded resources, stretched button images, clamping of a gain value by capability bits, a
 * device option probe, and a check of the host executable's name.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Reflection;

using ASCOM.Utilities;

internal static class GUtil
{
    private static i18n i18n_ = new i18n(string.Format("ASCOM.{0}.", DllUtil.tname));
    public static bool local {
        get { return i18n_.local; }
    }

    public static string fromid(string id)
    {
        return i18n_.fromid(id);
    }

    public static Bitmap loadPng(string name)
    {
        // The resource name is ASCOM.AlveRel.Resources.{name}.png, so name excludes the extension.
        return new Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream(string.Format("ASCOM.{0}.Resources.{1}.png", DllUtil.tname, name)));
    }

    public static void BtnImage(Button btn, Bitmap rsc)
    {
        btn.BackgroundImage = rsc;
        btn.BackgroundImageLayout = ImageLayout.Stretch;
    }

    public static void CheckCVGain(UInt64 flag, ref int cvgain)
    {
        // The 0x800000000 bit is checked first and allows 0 to 2. Failing that, the 0x4000000 bit
        // allows 0 or 1, and otherwise the value becomes 0. For example, 5 with both bits set
        // becomes 2.
        if (0 != (flag & 0x800000000UL))
        {
            if (cvgain < 0)
                cvgain = 0;
            else if (cvgain > 2)
                cvgain = 2;
        }
        else if (0 != (flag & 0x4000000UL))
        {
            if (cvgain < 0)
                cvgain = 0;
            else if (cvgain > 1)
                cvgain = 1;
        }
        else
            cvgain = 0;
    }

    public static bool SupportTaillight(Tcam cam)
    {
        int iTaillight = 1;
        // Support is judged only by whether the option can be read; the value read is ignored.
        if (!cam.get_Option(Tcam.eOPTION.OPTION_TAILLIGHT, out iTaillight))
            return false;
        return true;
    }

    private static string GetExe() 
    {
        return Path.GetFileName(System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName); 
    }
    public static bool IsSharpCap() 
    { 
        // Matches the main module's file name, ignoring case.
        return 0 == String.Compare(GetExe(), "SharpCap.exe", StringComparison.OrdinalIgnoreCase);
    }
}
