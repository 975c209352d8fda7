/*
 * Stores the latest reply for each command name, with an expiry, for ConversationManager to fall
 * back on after a timeout. There is one entry per name, so Put replaces a stored reply for the
 * same name even when its arguments differ. Get returns a value only when the stored full command,
 * arguments included, matches and the entry has not expired.
 */
using System;
using System.Collections.Generic;


namespace ASCOM.SynScanMobile
{
    class CachedResponse
    {
        public readonly Command FullCommand;
        public readonly ConverseResult ConvRes;
        public readonly int LifeTimeMs;
        readonly int CreateTimeTick;

        /// <summary>
        /// A lifetime of 0 or less never expires. For example, an entry created at tick 1000 with a
        /// lifetime of 5000 is expired once the tick count passes 6000.
        /// </summary>
        public bool IsExpired
            => LifeTimeMs > 0 && Environment.TickCount > (CreateTimeTick + LifeTimeMs);

        public CachedResponse( Command fullCommand, ConverseResult convRes, int lifeTimeMs )
        {
            FullCommand = fullCommand;
            ConvRes = convRes;
            LifeTimeMs = lifeTimeMs;
            CreateTimeTick = Environment.TickCount;
        }
    }

    class ResponseCache
    {
        readonly Dictionary<string, CachedResponse> Dict = new Dictionary<string, CachedResponse>();

        public ConverseResult? Get( Command command )
        {
            if (!Dict.ContainsKey( command.Cmd ))
                return null;
            var item = Dict[command.Cmd];
            // A stale or mismatched entry is not removed, only ignored until the next Put for that
            // name overwrites it.
            if (item.IsExpired || !command.Eq( item.FullCommand ))
                return null;
            return item.ConvRes;
        }

        public void Put( Command command, ConverseResult convRes, int lifeTimeMs )
            => Dict[command.Cmd] = new CachedResponse( command, convRes, lifeTimeMs );

        public void Clear()
            => Dict.Clear();
    }
}
