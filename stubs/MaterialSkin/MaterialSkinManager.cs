// Stand-in for MaterialSkin's skin manager (not the library's code): keeps the theme and colour scheme and
// paints the forms it manages with them, on the plain Windows Forms controls.
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using MaterialSkin.Controls;

namespace MaterialSkin
{
    public enum TextShade { WHITE }

    public enum MouseState { HOVER, OUT }

    public static class NativeTextRenderer
    {
        public enum TextAlignFlags { Center }
    }

    public class ColorScheme
    {
        public readonly Color PrimaryColor, DarkPrimaryColor, TextColor;

        // The light primary and accent colours tint what this stand-in does not draw (ripples, drawer).
        public ColorScheme(Color primary, Color darkPrimary, Color lightPrimary, Color accent, TextShade textShade)
        {
            PrimaryColor = primary;
            DarkPrimaryColor = darkPrimary;
            TextColor = textShade == TextShade.WHITE ? Color.White : Color.Black;
        }
    }

    public class MaterialSkinManager
    {
        public enum Themes { LIGHT, DARK }

        public static MaterialSkinManager Instance { get; } = new MaterialSkinManager();

        readonly List<MaterialForm> forms = new List<MaterialForm>();
        Themes theme;
        ColorScheme colorScheme = new ColorScheme(Color.DimGray, Color.Gray, Color.LightGray, Color.Orange, TextShade.WHITE);

        public bool EnforceBackcolorOnAllComponents { get; set; }

        public Themes Theme
        {
            get => theme;
            set { theme = value; UpdateForms(); }
        }

        public ColorScheme ColorScheme
        {
            get => colorScheme;
            set { colorScheme = value; UpdateForms(); }
        }

        public void AddFormToManage(MaterialForm form)
        {
            forms.Add(form);
            UpdateForms();
        }

        void UpdateForms()
        {
            Color back = theme == Themes.DARK ? Color.FromArgb(50, 50, 50) : Color.White;
            Color fore = theme == Themes.DARK ? Color.White : Color.FromArgb(222, 0, 0, 0);
            foreach (MaterialForm form in forms)
            {
                form.BackColor = colorScheme.DarkPrimaryColor;
                form.ForeColor = colorScheme.TextColor;
                Paint(form.Controls, back, fore);
            }
        }

        void Paint(Control.ControlCollection controls, Color back, Color fore)
        {
            foreach (Control control in controls)
            {
                if (control is MaterialButton)
                {
                    control.BackColor = colorScheme.PrimaryColor;
                    control.ForeColor = colorScheme.TextColor;
                }
                else if (EnforceBackcolorOnAllComponents && !(control is PictureBox))
                {
                    control.BackColor = back;
                    control.ForeColor = fore;
                }
                Paint(control.Controls, back, fore);
            }
        }
    }
}
