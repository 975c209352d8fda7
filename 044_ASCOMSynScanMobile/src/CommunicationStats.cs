/*
 * Keeps two histograms of conversation outcomes, one of response time in 50 ms bins and one of
 * retry count. AddData adds one conversation at a time and ClearData empties both; each raises
 * UpdateEvent so a listener can refresh. Each Stat_*Bins property gives one label per slot of the
 * matching Stat_*Counts sequence, in the same order.
 */
using System;
using System.Collections.Generic;
using System.Linq;


namespace ASCOM.SynScanMobile
{
    class CommunicationStats
    {
        /// <summary>
        /// Bin i covers i*50 up to i*50+49 ms, and the last bin (18) collects everything from 900
        /// ms up.
        /// </summary>
        const int _RespTimeBins = 19;
        const int _RespTimeBinSize = 50;
        readonly int[] _RespTimeCounts = new int[_RespTimeBins];
        
        const int _RetryMax = 3;
        /// <summary>
        /// Slots 0 to 3 count retries, and the extra final slot counts failed conversations.
        /// </summary>
        readonly int[] _RetryCounts = new int[1 + _RetryMax + 1];
        
        public event EventHandler UpdateEvent;

        public IEnumerable<int> Stat_RespTimeCounts
            => _RespTimeCounts;

        /// <summary>
        /// Each label is its bin's upper limit: bin 0 is "50", bin 17 is "900", and bin 18 is
        /// "Other".
        /// </summary>
        public IEnumerable<string> Stat_RespTimeBins
            => Enumerable.Range( 1, _RespTimeBins-1 )
            .Select( i => (i * _RespTimeBinSize).ToString() )
            .Concat( new String[] { "Other" } ).ToArray();

        public IEnumerable<int> Stat_RetryCounts
            => _RetryCounts;

        public IEnumerable<string> Stat_RetryBins
            => Enumerable.Range( 0, 1+_RetryMax )
            .Select( i => i.ToString() )
            .Concat( new String[] { "Failed" } ).ToArray();

        public void AddData( uint responseTimeMs, uint retryCount, bool communicationError )
        {
            // For example, 120 ms gives 120/50 = 2, labelled "150", and 5000 ms gives 100, which
            // is clamped to 18.
            int respTimeBin = ((int)responseTimeMs) / _RespTimeBinSize;
            int respTimeBinValue = Math.Min( _RespTimeBins-1, respTimeBin );
            _RespTimeCounts[respTimeBinValue] += 1;

            int retryCountValue = Math.Min( _RetryMax, (int)retryCount );
            // A communication error goes to the "Failed" slot whatever its retry count; otherwise
            // any retry count above 3 is counted as 3.
            int retryCountBin = (communicationError) ? (_RetryMax+1) : retryCountValue;
            _RetryCounts[retryCountBin] += 1;

            UpdateEvent?.Invoke( this, null );
        }

        public void ClearData()
        {
            Array.Clear( _RespTimeCounts, 0, _RespTimeCounts.Length );
            Array.Clear( _RetryCounts, 0, _RetryCounts.Length );
            UpdateEvent?.Invoke( this, null );
        }
    }
}
