/*
 * A WPF up/down box for a whole number between Min and Max, with a label, a text input and
 * decrease and increase buttons. Clicks step the value by one, while typed text is filtered per
 * keystroke and committed when the user presses Return or the input loses focus. The Value setter
 * clamps to the range, enables or disables the buttons at the ends and writes the number back into
 * the text box. _GotFocus and _ValueChanged together make the setter ignore assignments while the
 * input has focus, except the one made on Return.
 */
using System;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace ASCOM.LORMELOR.APP.UI.Controls
{
    public partial class IntUpDown : UserControl
    {
        // Routed Events

        public static RoutedEvent ClickDecreaseIntEvent = EventManager.RegisterRoutedEvent("ClickDecreaseInt", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(LongUpDown));
        public static RoutedEvent ClickIncreaseIntEvent = EventManager.RegisterRoutedEvent("ClickIncreaseInt", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(LongUpDown));
        /// <summary>
        /// Bubbles up the element tree; it is raised after each click, on Return, on focus loss and
        /// on keystrokes within the length limit.
        /// </summary>
        public static RoutedEvent ValueChangedIntEvent = EventManager.RegisterRoutedEvent("ValueChangedInt", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(System.Windows.Controls.Button));

        public event RoutedEventHandler ClickDecreaseInt
        {
            add { AddHandler(ClickDecreaseIntEvent, value); }
            remove { RemoveHandler(ClickDecreaseIntEvent, value); }
        }

        public event RoutedEventHandler ClickIncreaseInt
        {
            add { AddHandler(ClickIncreaseIntEvent, value); }
            remove { RemoveHandler(ClickIncreaseIntEvent, value); }
        }

        /// <summary>
        /// Matches any character other than a digit, '.' or '-'. "1a" is therefore blocked while
        /// typing, whereas "1." passes here and later fails int parsing, which keeps the old value.
        /// </summary>
        private static readonly Regex _regex = new Regex("[^0-9.-]+"); // regex that matches disallowed text

        // Private variables
        private int _Value;                                                     // Variable for Value
        private int _Min = 0;                                                   // Variable for Min
        /// <summary>
        /// Set in Input_GotFocus and cleared in Input_LostFocus.
        /// </summary>
        private bool _GotFocus = false;                                         // Variable to used to determine if the TextBox has Focus
        /// <summary>
        /// Set only on Return, so that one assignment passes the focus check; the setter clears it
        /// afterwards.
        /// </summary>
        private bool _ValueChanged = false;
        private string _Text = "IntUpDown";                                     // Variable for Text
        private int _Max = 99;                                                  // Variable for Max
        /// <summary>
        /// Caps the length of typed text in Input_PreviewTextInput; the default 2 allows two
        /// characters, e.g. "99".
        /// </summary>
        private int _MaxLength = 2;                                             // Variable for MaxLength
        
        public IntUpDown()
        {
            InitializeComponent();
        }

        // Public Variable Properties
        public int Value
        {
            get
            {
                return _Value;
            }
            set
            {
                // An assignment made while the user is typing would replace the unfinished text in
                // the box.
                if (_GotFocus && !_ValueChanged)
                {
                    return;                                                     // if the TextBox has Focus and the ValueChanged event was not fired, just return
                }

                // Strictly inside the range both buttons stay usable; at or past an end the value
                // is clamped and the outward button disabled. With Min 0 and Max 99, 150 becomes
                // 99 and Increase is disabled.
                if (value > _Min && value < _Max)
                {
                    _Value = value;
                    // Dispatcher.Invoke runs the button and text updates on the control's UI
                    // thread, so Value can be assigned from another thread.
                    this.Dispatcher.Invoke(new Action(() =>
                    {
                        Decrease.IsEnabled = true;
                        Increase.IsEnabled = true;
                    }));
                }
                else if (value <= _Min)
                {
                    _Value = _Min;
                    this.Dispatcher.Invoke(new Action(() =>
                    {
                        Decrease.IsEnabled = false;
                        Increase.IsEnabled = true;
                    }));
                }
                else if (value >= _Max)
                {
                    _Value = _Max;
                    this.Dispatcher.Invoke(new Action(() =>
                    {
                        Increase.IsEnabled = false;
                        Decrease.IsEnabled = true;
                    }));
                }

                this.Dispatcher.Invoke(new Action(() =>
                {
                    Input.Text = _Value.ToString();                             // Update TextBox Input
                }));

                if (_ValueChanged)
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

        public int Max
        {
            get
            {
                return _Max;
            }
            set
            {
                _Max = value;
                // Hands the number Max to the text box's own character limit; typed characters are
                // still capped by _MaxLength. The current Value is not re-clamped, and the new
                // bound applies on the next assignment.
                Input.MaxLength = _Max;
            }
        }

        public int Min
        {
            get
            {
                return _Min;
            }
            set
            {
                // As with Max, the current Value is not re-clamped here.
                _Min = value;
            }
        }

        public int MaxLength
        {
            get
            {
                return _MaxLength;
            }
            set
            {
                _MaxLength = value;
            }
        }

        // Functions
        private void Decrease_Click(object sender, RoutedEventArgs e)
        {
            // Raised before the step, so handlers still see the old Value; ValueChangedInt follows
            // after clamping.
            RoutedEventArgs newEventArgs = new RoutedEventArgs(ClickDecreaseIntEvent, this);
            RaiseEvent(newEventArgs);

            // The setter clamps a step past an end, e.g. 0 - 1 with Min 0 stays 0.
            Value = _Value - 1;
            RaiseValueChanged();
        }

        private void Increase_Click(object sender, RoutedEventArgs e)
        {
            RoutedEventArgs newEventArgs = new RoutedEventArgs(ClickIncreaseIntEvent, this);
            RaiseEvent(newEventArgs);

            Value = _Value + 1;
            RaiseValueChanged();
        }

        private void Input_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            if ((sender as System.Windows.Controls.TextBox) != null)
            {
                // The new characters are appended to the end of the current text, whatever the
                // caret position or selection.
                string text_box_full_text = (sender as System.Windows.Controls.TextBox).Text + e.Text;
                // Over the limit the keystroke is always swallowed; with the default 2, a third
                // character typed after "12" is blocked.
                if(text_box_full_text.Length <= _MaxLength)
                {
                    // Raised for every keystroke within the limit, even one the regex then
                    // rejects, while Value still holds the last committed number.
                    this.RaiseValueChanged();
                    e.Handled = _regex.IsMatch(text_box_full_text);
                }
                else
                {
                    e.Handled = true;
                }
                
            }
            else
            {
                throw new NotImplementedException("TextBox_PreviewTextInput Can only Handle TextBoxes");
            }
        }

        private void Input_LostFocus(object sender, RoutedEventArgs e)
        {
            // Clearing the flag first lets the setter's focus guard accept the parsed number
            // below.
            _GotFocus = false;
            // Update Value
            if ((sender as System.Windows.Controls.TextBox) != null)
            {
                // int.TryParse fails on empty or non-numeric text and outside the int
                // range; the current value is then kept.
                int parsed;
                Value = int.TryParse((sender as System.Windows.Controls.TextBox).Text, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out parsed) ? parsed : _Value;

                // Raised even when the text did not parse and Value is unchanged.
                this.RaiseValueChanged();
            }
            else
            {
                throw new NotImplementedException("TextBox_LostFocus Can only Handle TextBoxes");
            }
        }

        public event RoutedEventHandler ValueChangedInt
        {
            add { AddHandler(ValueChangedIntEvent, value); }
            remove { RemoveHandler(ValueChangedIntEvent, value); }
        }


        protected virtual void RaiseValueChanged()
        {
            // Raise the event, which will bubble up through the element tree. 
            RoutedEventArgs newEventArgs = new RoutedEventArgs(ValueChangedIntEvent, this);
            RaiseEvent(newEventArgs);
        }

        private void Input_GotFocus(object sender, RoutedEventArgs e)
        {
            _GotFocus = true;
        }

        private void Input_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                // Return leaves focus in the box, so this flag must be set for the assignment
                // below to pass the setter's guard.
                _ValueChanged = true;
                int parsed;
                Value = int.TryParse((sender as System.Windows.Controls.TextBox).Text, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out parsed) ? parsed : _Value;

                this.RaiseValueChanged();
            }
        }
    }
}
