/*
 * A WPF user control that sets its ESC button's text, exposes four string dependency properties
 * with default values, and has two click handlers that call Show on MainWindow.L and MainWindow.S.
 * Each of those steps shows any exception in a message box rather than letting it escape.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace ASCOM.LORMELOR.APP.UI.test
{
    /// <summary>
    /// UserControl1.xaml 的交互逻辑
    /// </summary>
    public partial class UserControl1 : UserControl
    {
        public UserControl1()
        {
            // This must run first, because the generated code assigns the named element btnESC
            // here and it would be null before.
            InitializeComponent();
            try
            {
                // Sets the button text in code; a failure here is shown to the user instead of
                // aborting construction.
                this.btnESC.Content = "ESC";
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }
        }

        /// <summary>
        /// Colors are stored as ARGB hex strings, not brushes; this default has alpha FF, so it is
        /// fully opaque.
        /// </summary>
        public static readonly DependencyProperty DitherButtonColorProperty = DependencyProperty.Register("DitherButtonColor", typeof(string), typeof(UserControl1), new PropertyMetadata("#FFDA4F4F"));
        public string DitherButtonColor
        {
            get { return (string)GetValue(DitherButtonColorProperty); }
            set { SetValue(DitherButtonColorProperty, value); }
        }

        /// <summary>
        /// The default "ESC" matches the text the constructor writes into btnESC.
        /// </summary>
        public static readonly DependencyProperty btnEscTextProperty = DependencyProperty.Register("btnEscText", typeof(string), typeof(UserControl1), new PropertyMetadata("ESC"));
        public string btnEscText
        {
            get { return (string)GetValue(btnEscTextProperty); }
            set { SetValue(btnEscTextProperty, value); }
        }


        /// <summary>
        /// The default "#FFFFFFFF" is opaque white in the same ARGB string form.
        /// </summary>
        public static readonly DependencyProperty btnColorProperty = DependencyProperty.Register("btnColor", typeof(string), typeof(UserControl1), new PropertyMetadata("#FFFFFFFF"));
        public string btnColor
        {
            get { return (string)GetValue(btnColorProperty); }
            set { SetValue(btnColorProperty, value); }
        }

        public static readonly DependencyProperty DitherButtonContentProperty = DependencyProperty.Register("DitherButtonContent", typeof(string), typeof(UserControl1), new PropertyMetadata("D"));
        public string DitherButtonContent
        {
            get { return (string)GetValue(DitherButtonContentProperty); }
            set { SetValue(DitherButtonContentProperty, value); }
        }



        private void Button_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Any exception from Show is shown as full text in a message box.
                MainWindow.L.Show();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            try
            {
                // Same pattern as the other handler, but it calls Show on MainWindow.S.
                MainWindow.S.Show();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }
        }
    }
}
