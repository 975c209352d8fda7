/*
 * A tool-window form that shows DDR status messages one per line in a read-only text box and keeps
 * the view scrolled to the newest line. The form has no control box, so it is dismissed only with
 * its Hide button. Hide leaves the instance alive for reuse and clears
 * Common.ddrStatusLoggerEnabled.
 */
using System;
using System.Windows.Forms;

namespace ASCOM.PELSAVEL 
{
    /// <summary>
    /// A logger for DDR status information. 
    /// </summary>
    public partial class DDRStatusInfo : Form
    {
        
        /// <summary>
        /// Constructor for logger form
        /// </summary>
        public DDRStatusInfo()
        {
            InitializeComponent();
            // customize styles to make Log display readable
            this.SetStyle(ControlStyles.UserPaint, true);
            this.SetStyle(ControlStyles.AllPaintingInWmPaint, true);
            this.SetStyle(ControlStyles.DoubleBuffer, true);
            
        }

        /// <summary>
        /// Each change to the text, whether an append or a clear, moves the caret to the end and
        /// scrolls to it.
        /// </summary>
        private void textBox_ddrInfo_TextChanged(object sender, EventArgs e)
        {
            // Open display scrolled to bottom
            this.textBox_ddrInfo.SelectionStart = this.textBox_ddrInfo.TextLength;
            this.textBox_ddrInfo.ScrollToCaret();
        }

        /// <summary>
        /// Puts CRLF only between lines, so the first message on an empty box gets no leading blank
        /// line. After "a" then "b" the text is "a\r\nb".
        /// </summary>
        internal void AddLineMsg(string str)
        {
            if (textBox_ddrInfo.TextLength > 0)
            {
                textBox_ddrInfo.AppendText("\r\n" + str);
            }
            else
            {
                textBox_ddrInfo.AppendText(str);
            }
        }


        /// <summary>
        /// Does nothing when the box is already empty.
        /// </summary>
        internal void ClearMsg()
        {
            if (textBox_ddrInfo.TextLength > 0)
            {
                textBox_ddrInfo.Clear();
            }
        }

        /// <summary>
        /// Hides the form instead of closing it, so its text stays, and turns the logger flag off
        /// in Common.
        /// </summary>
        private void button_hide_Click(object sender, EventArgs e)
        {
            this.Hide();
            Common.ddrStatusLoggerEnabled = false;
        }

        private void button_clear_Click(object sender, EventArgs e)
        {
            textBox_ddrInfo.Clear();
        }

        private void DDRStatusInfo_Load(object sender, EventArgs e)
        {
        }
    }
}
