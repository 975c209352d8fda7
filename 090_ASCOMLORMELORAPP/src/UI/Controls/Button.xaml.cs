using System;
using System.Windows;
using System.Windows.Controls;


namespace ASCOM.LORMELOR.APP.UI.Controls
{
    /// <summary>
    /// Interaktionslogik für Button.xaml
    /// </summary>
    public partial class Button : UserControl
    {
        private string _Text = "BUTTON";
        public string Text
        {
            set
            {
                // The text is stored upper-cased, so the getter never returns the exact value
                // given.
                _Text = value.ToUpper();
                Btn.Content = _Text;
            }
            get{ return (_Text); }
        }

        public Button()
        {
            InitializeComponent();
        }

        // Create a custom routed event by first registering a RoutedEventID
        // This event uses the bubbling routing strategy
        public static RoutedEvent ClickEvent = EventManager.RegisterRoutedEvent(
            "Click", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(Button));

        // Provide CLR accessors for the event
        public event RoutedEventHandler Click
        {
            add { AddHandler(ClickEvent, value); }
            remove { RemoveHandler(ClickEvent, value); }
        }
        // This method raises the Click event
        protected virtual void OnClick()
        {
            RoutedEventArgs newEventArgs = new RoutedEventArgs(Button.ClickEvent, this);
            RaiseEvent(newEventArgs);
        }

        /// <summary>
        /// The inner button's click is raised again as this control's own bubbling Click event, so
        /// parents can handle it on this control.
        /// </summary>
        private void Btn_Click(object sender, RoutedEventArgs e)
        {
            OnClick();
        }
    }
}
