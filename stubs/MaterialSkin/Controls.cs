// Stand-in for MaterialSkin's controls (not the library's code): each is the Windows Forms control it stands
// for, with the style properties that the designer code sets; the skin manager paints them.
using System.Drawing;
using System.Windows.Forms;

namespace MaterialSkin.Controls
{
    public class MaterialForm : Form
    {
        public bool DrawerAutoShow { get; set; }
        public bool DrawerBackgroundWithAccent { get; set; }
        public bool DrawerShowIconsWhenHidden { get; set; }
        public TabControl DrawerTabControl { get; set; }

        public bool Sizable
        {
            get => FormBorderStyle == FormBorderStyle.Sizable;
            set => FormBorderStyle = value ? FormBorderStyle.Sizable : FormBorderStyle.FixedSingle;
        }
    }

    public class MaterialTabControl : TabControl
    {
        public int Depth { get; set; }
        public MouseState MouseState { get; set; }
    }

    public class MaterialCard : Panel
    {
        public int Depth { get; set; }
        public MouseState MouseState { get; set; }
    }

    public class MaterialLabel : Label
    {
        public int Depth { get; set; }
        public MouseState MouseState { get; set; }
    }

    public class MaterialSwitch : CheckBox
    {
        public int Depth { get; set; }
        public MouseState MouseState { get; set; }
        public Point MouseLocation { get; set; }
        public bool Ripple { get; set; }
    }

    public class MaterialComboBox : ComboBox
    {
        public int Depth { get; set; }
        public MouseState MouseState { get; set; }
        public bool AutoResize { get; set; }
        public int StartIndex { get; set; }

        // The designer code sets an owner-drawn list: the control draws its items itself.
        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            e.DrawBackground();
            if (e.Index >= 0)
                TextRenderer.DrawText(e.Graphics, GetItemText(Items[e.Index]), Font, e.Bounds, e.ForeColor, TextFormatFlags.VerticalCenter);
            base.OnDrawItem(e);
        }
    }

    public class MaterialTextBox : RichTextBox
    {
        public int Depth { get; set; }
        public MouseState MouseState { get; set; }
        public bool AnimateReadOnly { get; set; }
        public bool UseTallSize { get; set; }
        public Image LeadingIcon { get; set; }
        public Image TrailingIcon { get; set; }
    }

    public class MaterialButton : Button
    {
        public enum MaterialButtonDensity { Default }
        public enum MaterialButtonType { Contained }

        public int Depth { get; set; }
        public MouseState MouseState { get; set; }
        public MaterialButtonDensity Density { get; set; }
        public MaterialButtonType Type { get; set; }
        public bool HighEmphasis { get; set; }
        public bool UseAccentColor { get; set; }
        public Color NoAccentTextColor { get; set; }

        public Image Icon
        {
            get => Image;
            set { Image = value; ImageAlign = ContentAlignment.MiddleLeft; }
        }

        public NativeTextRenderer.TextAlignFlags TxtAlign { get; set; }   // centred, as a Button's text is
    }
}
