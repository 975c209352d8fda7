using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace ASCOM.LORMELOR.APP.UI.Controls
{
    public partial class ToggleButton : UserControl
    {
        // Private Variables
        private Thickness PosLeft = new Thickness(3, 13, 26, 13);                         // Containes margin for left position
        /// <summary>
        /// In the 43 by 40 grid these margins leave the ellipse 14 by 14, a circle resting at the
        /// left or right end of the track.
        /// </summary>
        private Thickness PosRight = new Thickness(26, 13, 3, 13);                        // Containes margin for right position

        private SolidColorBrush Off = new SolidColorBrush(Color.FromRgb(68, 68, 68));   // Containes fill color for Off
        private SolidColorBrush On = new SolidColorBrush(Color.FromRgb(103, 58, 183)); // Containes fill color for On

        private bool _Toggled = false;                                                  // Containes status of the toggle, on/off
        private string _Text = "ToggleButton";                                          // Containes the text displayed in the UI

        // Swicth Constructor
        public ToggleButton()
        {
            InitializeComponent();
            // The control starts in the off state with the knob on the left.
            Background.Fill = Off;
            Switch.Margin = PosLeft;
            this._Toggled = false;
        }

        public bool IsToggled
        {
            get
            {
                return this._Toggled;
            }
            set
            {
                // The setter updates only the colour and knob position. No event is raised.
                if (value == true)
                {
                    Background.Fill = On;
                    Switch.Margin = PosRight;

                }
                else
                {
                    Background.Fill = Off;
                    Switch.Margin = PosLeft;
                }

                this._Toggled = value;
            }
        }

        public string Text
        {
            get
            {
                return this._Text;
            }
            set
            {
                this._Text = value;
                Label.Content = this._Text;
            }
        }

        // Switch Functions
        private void Switch_MouseDown(object sender, MouseButtonEventArgs e)
        {

            // In the XAML code the Switch would result outside the background
            if (this.IsToggled == false)
            {
                
                // Clicking either the knob or the track flips the state by the same rule.
                Background.Fill = On;
                Switch.Margin = PosRight;
                this._Toggled = true;
               
            }
            else
            {
                Background.Fill = Off;
                Switch.Margin = PosLeft;
                this._Toggled = false;              
            }
        }

        private void Background_MouseDown(object sender, MouseButtonEventArgs e)
        {

            // In the XAML code the Switch would result outside the background
            if (this.IsToggled == false)
            {
               
                Background.Fill = On;
                Switch.Margin = PosRight;
                this._Toggled = true;
                
            }
            else
            {
                Background.Fill = Off;
                Switch.Margin = PosLeft;
                this._Toggled = false;
            }
        }
    }
}
