/*
 * Open builds the form, runs its message loop on a background STA thread, and waits until the form
 * is shown before returning it. The caller keeps the returned form and later calls
 * CloseFromAnyThread. Updates from CS may come on any thread, so they are passed to the form's
 * thread before the label is rewritten.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

namespace ASCOM.SynScanMobile
{
    /// <summary>
    /// Shows the communication statistics, count per response-time bin and per retry count, refreshed on each
    /// UpdateEvent. It runs on a thread of its own, since the driver's caller need not pump messages.
    /// </summary>
    class CommStatsForm : Form
    {
        readonly CommunicationStats CS;
        readonly Label lblStats = new Label() { Name = "lblStats", Dock = DockStyle.Fill, Font = new Font( FontFamily.GenericMonospace, 8.25F ) };

        CommStatsForm( CommunicationStats cs )
        {
            CS = cs;
            Name = "CommStatsForm";
            Text = "Communication Statistics";
            Icon = Properties.Resources.DefaultIcon;
            ClientSize = new Size( 900, 40 );
            Controls.Add( lblStats );
            ShowStats();
            CS.UpdateEvent += OnUpdate;
            // Unsubscribing on close stops CS from calling into a closed form and from holding a
            // reference to it.
            FormClosed += ( s, e ) => CS.UpdateEvent -= OnUpdate;
        }

        public static CommStatsForm Open( CommunicationStats cs )
        {
            var form = new CommStatsForm( cs );
            var shown = new ManualResetEvent( false );
            form.Shown += ( s, e ) => shown.Set();
            var thread = new Thread( () => Application.Run( form ) ) { IsBackground = true };
            thread.SetApartmentState( ApartmentState.STA );
            thread.Start();
            // Once Shown has fired the handle exists, so the IsHandleCreated checks pass for the
            // returned form.
            shown.WaitOne();
            return form;
        }

        /// <summary>
        /// Returns once the window is closed.
        /// </summary>
        public void CloseFromAnyThread()
        {
            if (IsHandleCreated)
                Invoke( new Action( Close ) );
        }

        void OnUpdate( object sender, EventArgs e )
        {
            // BeginInvoke does not block the thread raising the event. Updates are skipped while
            // there is no handle.
            if (IsHandleCreated)
                BeginInvoke( new Action( ShowStats ) );
        }

        void ShowStats()
            => lblStats.Text = "Response ms " + Counts( CS.Stat_RespTimeBins, CS.Stat_RespTimeCounts ) + "\n" +
                "Retries     " + Counts( CS.Stat_RetryBins, CS.Stat_RetryCounts );

        /// <summary>
        /// Zip pairs each bin with the count at the same position and stops at the shorter
        /// sequence, so bins {"&lt;100","&lt;200"} with counts {3,5} give "&lt;100:3 &lt;200:5".
        /// </summary>
        static string Counts( IEnumerable<string> bins, IEnumerable<int> counts )
            => string.Join( " ", bins.Zip( counts, ( b, c ) => b + ":" + c ) );
    }
}
