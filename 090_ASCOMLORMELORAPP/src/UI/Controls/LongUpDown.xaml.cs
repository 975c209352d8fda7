/*
 * A WPF up/down box for a decimal kept to one place between the fixed limits 0 and 99.9, with a
 * label, a text input and two step buttons. Clicks step by 0.1, typed text must match a signed
 * decimal pattern, and the text is committed on Return or when the input loses focus. The Value
 * setter clamps, rounds, toggles the buttons and rewrites the text in "0.0" form. _GotFocus and
 * _ValueChanged keep assignments from overwriting the text while it is typed, except the one made
 * on Return.
 */
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace ASCOM.LORMELOR.APP.UI.Controls
{
    public partial class LongUpDown : UserControl
    {
        // Routed Events

        public static RoutedEvent ClickDecreaseLongEvent    = EventManager.RegisterRoutedEvent("ClickDecreaseLong",    RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(LongUpDown));
        public static RoutedEvent ClickIncreaseLongEvent    = EventManager.RegisterRoutedEvent("ClickIncreaseLong",    RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(LongUpDown));
        /// <summary>
        /// Raised only on Return and on focus loss, not after button clicks.
        /// </summary>
        public static RoutedEvent ValueChangedLongEvent     = EventManager.RegisterRoutedEvent("ValueChangedLong",     RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(System.Windows.Controls.Button));

        public event RoutedEventHandler ClickDecreaseLong
        {
            add { AddHandler(ClickDecreaseLongEvent, value); }
            remove { RemoveHandler(ClickDecreaseLongEvent, value); }
        }

        public event RoutedEventHandler ClickIncreaseLong
        {
            add { AddHandler(ClickIncreaseLongEvent, value); }
            remove { RemoveHandler(ClickIncreaseLongEvent, value); }
        }

        public event RoutedEventHandler ValueChangedLong
        {
            add { AddHandler(ValueChangedLongEvent, value); }
            remove { RemoveHandler(ValueChangedLongEvent, value); }
        }

        /// <summary>
        /// Tests the whole would-be text: an optional leading minus, digits, at most one dot, then
        /// digits. "", "-" and "." all match, so partial numbers can be typed, while "1.2.3" does
        /// not.
        /// </summary>
        private static readonly Regex _regex = new Regex(@"^-?\d*\.?\d*$"); // regex that matches allowed text

        // Private variables
        private double _Value;                                                  // Variable for Value
        private string _Text = "LongUpDown";                                    // Variable for Text
        private bool _GotFocus = false;                                         // Variable to used to determine if the TextBox has Focus
        private bool _ValueChanged = false;                                     // Variable to used to determine if ValueChanged event was fired
        public LongUpDown()
        {
            InitializeComponent();
            // _Value is 0 at construction, so Decrease starts disabled and Increase enabled.
            if (_Value <= 0)
            {
                Decrease.IsEnabled = false;
            }
            if (_Value >= 99.9F)
            {
                Increase.IsEnabled = false;
            }
        }

        // Public Variable Properties
        public double Value
        {
            get
            {
                return _Value;
            }
            set
            {
                if (_GotFocus && !_ValueChanged )
                {
                    return;                                                     // if the TextBox has Focus and the ValueChanged event was not fired, just return
                }

                // 99.9F is a float widened to double, about 99.90000153, so a typed 99.9 falls in
                // this branch and keeps both buttons enabled.
                if(value > 0 && value < 99.9F)
                {
                    // Rounding removes drift from the float step: 0.3 + 0.1F is about 0.4000000015
                    // and is stored as 0.4.
                    _Value = Math.Round(value, 1);
                    Decrease.IsEnabled = true;
                    Increase.IsEnabled = true;
                } else if (value <= 0)
                {
                    Decrease.IsEnabled = false;
                    Increase.IsEnabled = true;
                    // Zero and negatives, which the pattern lets through, become 0.0.
                    _Value = Math.Round(0.0, 1);
                } else if(value >= 99.9F)
                {
                    Increase.IsEnabled = false;
                    Decrease.IsEnabled = true;
                    // Rounding turns the widened float back into the double 99.9.
                    _Value = Math.Round(99.9F, 1);
                }

                // A US format keeps the dot separator that the invariant-culture parsing expects
                // on commit; 5 is shown as "5.0".
                this.Input.Text = _Value.ToString("0.0", CultureInfo.GetCultureInfo("en-US").NumberFormat); // Update TextBox Input

                if( _ValueChanged)
                {
                    _ValueChanged = false;
                }
            }
        }

        public string Text
        {
            get
            {
                return _Text;
            }
            set
            {
                _Text = value;
                Label.Content = _Text;
            }
        }

        // Functions
        private void Decrease_Click(object sender, RoutedEventArgs e)
        {
            // Raised before the step, so handlers see the old Value, and no ValueChangedLong
            // follows the click.
            RoutedEventArgs newEventArgs = new RoutedEventArgs(LongUpDown.ClickDecreaseLongEvent);
            RaiseEvent(newEventArgs);
            
            // Steps by the float 0.1F: 0.1 - 0.1F is about -1.5e-9, which lands in the lower
            // branch as 0.0 and disables Decrease.
            Value = _Value - 0.1F;
        }

        private void Increase_Click(object sender, RoutedEventArgs e)
        {
            RoutedEventArgs newEventArgs = new RoutedEventArgs(LongUpDown.ClickIncreaseLongEvent);
            RaiseEvent(newEventArgs);
            
            Value = _Value + 0.1F;
        }

        private void Input_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            if ((sender as System.Windows.Controls.TextBox) != null)
            {
                Console.WriteLine(e.Text);
                string text_box_full_text = (sender as System.Windows.Controls.TextBox).Text + e.Text;
                // The keystroke is cancelled when the appended text fails the pattern; this box
                // sets no length limit.
                e.Handled = !(_regex.IsMatch(text_box_full_text));
                
            }
            else
            {
                throw new NotImplementedException("TextBox_PreviewTextInput Can only Handle TextBoxes");
            }
        }

        private void Input_LostFocus(object sender, RoutedEventArgs e)
        {
            // Clearing the flag first lets the setter's focus guard accept the committed value.
            _GotFocus = false;
            // Update Value
            if ((sender as System.Windows.Controls.TextBox) != null)
            {
                // Text that does not parse (empty, "-" or ".") keeps the current value.
                double parsed;
                // The invariant culture matches the dot the pattern allows; "12.34" parses to
                // 12.34 and the setter stores 12.3.
                Value = double.TryParse((sender as System.Windows.Controls.TextBox).Text, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out parsed) ? parsed : _Value;

                // Raise the event, which will bubble up through the element tree. 
                RoutedEventArgs newEventArgs = new RoutedEventArgs(LongUpDown.ValueChangedLongEvent);
                RaiseEvent(newEventArgs);


            }
            else
            {
                throw new NotImplementedException("TextBox_LostFocus Can only Handle TextBoxes");
            }
        }

        private void Input_GotFocus(object sender, RoutedEventArgs e)
        {
            _GotFocus = true;
        }

        private void Input_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                // Return keeps focus in the box, so this flag lets the assignment below pass the
                // setter's guard, which then clears it.
                _ValueChanged = true;
                double parsed;
                Value = double.TryParse((sender as System.Windows.Controls.TextBox).Text, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out parsed) ? parsed : _Value;

                // Raise the event, which will bubble up through the element tree.
                RoutedEventArgs newEventArgs = new RoutedEventArgs(LongUpDown.ValueChangedLongEvent);
                RaiseEvent(newEventArgs);
            }
        }
    }
}
