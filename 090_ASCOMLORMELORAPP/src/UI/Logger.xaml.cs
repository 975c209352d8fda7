/*
 * Shows timestamped, colour-coded log lines in a read-only rich text window and also appends each
 * line to a daily text file under the user's local application data folder. Info, Warn, Error and
 * Debug add a level prefix and pass the text to AppendText. AppendText writes to the box on the UI
 * thread, then writes the same text, without its line break, to the file under a shared lock.
 * Closing the window only hides it, so the instance and its text stay available for later calls.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;

namespace ASCOM.LORMELOR.APP.UI
{
    /// <summary>
    /// Interaction logic for Logger.xaml
    /// </summary>
    public partial class Logger : Window
    {
        string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LORMELOR.APP", "Logs");
        /// <summary>
        /// Static, so file writes from every Logger instance and thread are serialized, not just
        /// those of one window.
        /// </summary>
        private static readonly object fileLock = new object();
        /// <summary>
        /// The date is read once, when the instance is built, so a window created before midnight
        /// keeps writing to that earlier day's file.
        /// </summary>
        string filePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LORMELOR.APP", "Logs") + @"\" + DateTime.Now.ToString("yyyy-MM-dd") + ".txt";

        public static readonly DependencyProperty WindowTitleProperty =
          DependencyProperty.Register("WindowTitle", typeof(string),
          typeof(Logger), new PropertyMetadata("LORMELOR.APP Log"));

        public string WindowTitle
        {
            get { return (string)GetValue(WindowTitleProperty); }
            set { SetValue(WindowTitleProperty, value); }
        }

        private static void Main()
        {
        }

        public Logger()
        {
            InitializeComponent();
            // Cancelling Closing and hiding instead keeps this instance usable after the user
            // closes it.
            this.Closing += new CancelEventHandler(HideWindow);
        }

        private void HideWindow(object sender, CancelEventArgs e)
        {
            e.Cancel = true;
            this.Hide();
        }


        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            this.Hide();
        }

        private void rtbLogger_KeyDown(object sender, KeyEventArgs e)
        {
            e.Handled = true;
        }

        private void rtbLogger_TextChanged(object sender, TextChangedEventArgs e)
        {
        }

        private void rtbLogger_Pasting(object sender, DataObjectPastingEventArgs e)
        {
            // Cancelling the paste command keeps pasted content out of the log.
            e.CancelCommand();
        }

        private void rtbLogger_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Every key is marked handled before the box processes it, so the user cannot edit the
            // log text.
            e.Handled = true;

            if (e.Key == Key.Back || e.Key == Key.Space)
            {
                e.Handled = true;
            }
        }

        private void Grid_MouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // DragMove throws if the left mouse button is not down, so the empty catch ignores
                // such clicks.
                DragMove();
            }
            catch { }
        }

        public void Info(string msg)
        {
            AppendText("INFO \t " + msg + " \t " + Environment.NewLine, Colors.Black, Colors.Transparent);
        }

        public void Info(object title,object msg)
        {
            // Title and message become two separate lines with separate timestamps; a null
            // argument throws on ToString.
            AppendText("INFO \t " + title.ToString() + " \t " + Environment.NewLine, Colors.Black, Colors.Transparent);
            AppendText("INFO \t " + msg.ToString() + " \t " + Environment.NewLine, Colors.Black, Colors.Transparent);
        }    

        public void Warn(string msg)
        {
            AppendText("WARN \t " + msg + " \t " + Environment.NewLine, Colors.Black, Colors.Orange);           
        }

        public void Error(string msg)
        {
            AppendText("ERROR \t " + msg + " \t " + Environment.NewLine, Colors.White, Colors.Red);
        }

        public void Error(object title, object msg)
        {
            AppendText("ERROR \t " + title.ToString() + " \t " + Environment.NewLine, Colors.White, Colors.Red);
            AppendText("ERROR \t " + msg.ToString() + " \t " + Environment.NewLine, Colors.White, Colors.Red);
        }

        public void Debug(object msg)
        {
            AppendText("DEBUG \t " + msg.ToString() + " \t " + Environment.NewLine, Colors.Black, Colors.White);
        }   

        private void AppendText(string msg, Color foregroundColor, Color backgroundColor)
        {
            // The time is taken on the calling thread before dispatching, e.g. "[yyyy-MM-dd
            // HH:mm:ss] \t INFO \t text \t ".
            string msgTime = "[" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "] \t " + msg;          
            // Invoke runs synchronously on the UI thread, so other threads may log, but each
            // caller waits until the text is shown.
            this.Dispatcher.Invoke(() =>
            {
                // An empty range at the document end receives the text, so the colours below apply
                // only to this entry.
                TextRange tr = new TextRange(rtbLogger.Document.ContentEnd, rtbLogger.Document.ContentEnd) { Text = msgTime };
                tr.ApplyPropertyValue(TextElement.BackgroundProperty, new SolidColorBrush(backgroundColor));
                tr.ApplyPropertyValue(TextElement.ForegroundProperty, new SolidColorBrush(foregroundColor));
                rtbLogger.ScrollToEnd();
            });
            lock (fileLock)
            {
                // The line break is removed because WriteLine adds its own; the tabs stay in the
                // file.
                AppednToFile(msgTime.Replace(Environment.NewLine, ""));
            }
        }

        private void AppednToFile(string msg)
        {
            // CreateDirectory also creates the missing LORMELOR.APP parent folder.
            if (!Directory.Exists(folder))
            {
                Directory.CreateDirectory(folder);
            }

            // An existing day file is extended; otherwise a new one is created with this first
            // line.
            if (File.Exists(filePath))
            {
                using (StreamWriter w = File.AppendText(filePath))
                {
                    w.WriteLine(msg);
                }
            }
            else
            {
                using (StreamWriter w = File.CreateText(filePath))
                {               
                    w.WriteLine(msg);
                }            
            }                       
        }      
    }
}
