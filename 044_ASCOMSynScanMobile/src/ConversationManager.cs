using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;

using ZenvoLix;

namespace ASCOM.SynScanMobile
{
    /// <summary>
    /// Returns true when a reply's arguments have the expected count, types and range; a checker
    /// may also capture parsed values as a side effect.
    /// </summary>
    internal delegate bool ArgsChecker( Argument[] args );

    internal enum ResponseCode { Ok, Unknown, Unimplemented, InvalidOperation, InvalidValue, Error };

    struct UnpackedResponse
    {
        public string Head;
        public string Cmd;
        public Argument[] Args;
    }

    /// <summary>
    /// Each nullable field stays null when it was never determined: all of them on a timeout, and
    /// ArgsCorrect also when there is no checker or the reply has no command field.
    /// </summary>
    internal struct ConverseResult
    {
        public bool IsTimeout;
        public ResponseCode? Code;
        public bool? CmdEchoMatches;
        public Argument[] Args;
        public bool? ArgsCorrect;

        /// <summary>
        /// A missing argument check counts as passing, so an "Ok" head with a matching echo and no
        /// checker is successful.
        /// </summary>
        public bool Successful =>
            (!IsTimeout) &&
            (Code == ResponseCode.Ok) &&
            (CmdEchoMatches == true) &&
            ((!ArgsCorrect.HasValue) || (ArgsCorrect.Value));
    }

    /// <summary>
    /// Tells ConverseStaticInternal how to react to a condition; Return hands the result back for
    /// the caller to inspect.
    /// </summary>
    internal enum ConverseControl { Retry, Throw, Return };

    internal class ConverseParams
    {
        public ConverseControl OnTimeout;
        public ConverseControl OnError;
        public bool UseCache;

        /// <summary>
        /// By default, timeouts throw, bad replies are retried, and the cache is not used.
        /// </summary>
        public ConverseParams( ConverseControl onTimeout=ConverseControl.Throw, ConverseControl onError=ConverseControl.Retry, bool useCache=false )
        {
            OnTimeout = onTimeout;
            OnError = onError;
            UseCache = useCache;
        }
    }
    
    class ConversationManager
    {
        UDPComm UC;
        readonly CommunicationStats CS = new CommunicationStats();
        readonly ResponseCache ResponseCache = new ResponseCache();

        string _Host = null;

        public CommunicationStats CommunicationStats => CS;

        public bool IsConnected => UC != null;
        public string Host => _Host;

        /// <summary>
        /// Throws when already connected, so Disconnect must come first to change hosts. The read
        /// timeout is taken from settings.
        /// </summary>
        public void Connect( string host )
        {
            if (IsConnected)
                throw new InvalidOperationException();
            var newUC = new UDPComm( host, 11881 )
            {
                ReadTimeoutMs = (int)Properties.Settings.Default.CommTimeoutMs
            };
            UC = newUC;
            _Host = host;
        }

        /// <summary>
        /// Clearing the stats and cache here means nothing carries over to the next host.
        /// </summary>
        public void Disconnect()
        {
            if (!IsConnected)
                return;
            UC.Dispose();
            UC = null;
            _Host = null;
            // Forget about prior comm stats.
            CS.ClearData();
            // Forget about any cached communications.
            ResponseCache.Clear();
        }

        /// <summary>
        /// Each reply is parsed like a normal conversation reply, and only a successful one adds
        /// its id. Distinct removes an id that answered more than once.
        /// </summary>
        public List<Tid> FindDevices<Tid>( IDeviceFinder<Tid> deviceFinder, Command command, ArgsChecker argsChecker )
        {
            var foundHosts = new ConcurrentBag<Tid>();
            byte[] queryBytes = PackCommand( command ).ToASCIIBytes();
            Action<Tid, byte[]> onResponse = (Tid id, byte[] bytes)=>
            {
                if (ParseConverseResult( bytes, command.Cmd, argsChecker ).Successful)
                    foundHosts.Add( id );
            };

            deviceFinder.Find( queryBytes, onResponse );

            return foundHosts.Distinct().ToList();
        }

        enum CallerType { Method, Getter, Setter }

        /// <summary>
        /// Walks up the stack from the direct caller, skipping each frame whose method belongs to
        /// ConversationManager, and classifies the first frame outside it. An ordinary method gives
        /// Method, a special-name method starting with "get_" gives Getter, and any other
        /// special-name method gives Setter. The result chooses which not-implemented exception is
        /// thrown.
        /// </summary>
        private static CallerType GetCallerType()
        {
            var methodInfo = null as MethodBase;
            var sf = new System.Diagnostics.StackTrace();
            for (int frame_i=1; true; frame_i++)
            {
                methodInfo = sf.GetFrame( frame_i ).GetMethod();
                if (methodInfo.DeclaringType != typeof( ConversationManager ))
                    break;
            }
            if (!methodInfo.IsSpecialName)
                return CallerType.Method;
            if (methodInfo.Name.StartsWith( "get_" ))
                return CallerType.Getter;
            return CallerType.Setter;
        }

        /// <summary>
        /// The caller type comes from the stack, so this must be reached from code outside this
        /// class.
        /// </summary>
        public ConverseResult Converse( Command command, ArgsChecker argsChecker=null, ConverseParams convParams=null )
        {
            var callerType = GetCallerType();
            return ConverseStaticInternal( UC, CS, ResponseCache, callerType, command, argsChecker, convParams );
        }

        static ConverseResult ConverseStaticInternal( IComm comm, CommunicationStats cs, ResponseCache responseCache, CallerType callerType, Command command, ArgsChecker argsChecker, ConverseParams convParams )
        {
            if (convParams == null)
                convParams = new ConverseParams();

            var convRes = new ConverseResult() { };

            byte[] commandBytes = PackCommand( command ).ToASCIIBytes();

            // The timeout is reread from settings on every conversation, so a change takes effect
            // without reconnecting.
            comm.ReadTimeoutMs = (int)Properties.Settings.Default.CommTimeoutMs;
            comm.PrepareForConversation();

            var stopwatch = Stopwatch.StartNew();
            int round_count = 1;
            try
            {
                string log_preamble = string.Format( "> {0,-30}\t", PackCommand( command ) );
                // For example, CommRetries of 2 gives round_max 3 attempts; round_count holds the
                // number of attempts made so far.
                int round_max = 1 + (int)Properties.Settings.Default.CommRetries;
                for (; ; )
                {
                    comm.Write( commandBytes );
                    byte[] response = comm.Read();

                    convRes = ParseConverseResult( response, command.Cmd, argsChecker );
                    if (convRes.IsTimeout)
                    {
                        if (round_count != round_max)
                        {
                            // Not final attempt, keep going.
                            round_count++;
                            continue;
                        }

                        // Timeout after multiple attempts.
                        // Look for a useful cached response.
                        var cachedResponse = (convParams.UseCache) ? responseCache.Get( command ) : (ConverseResult?)null;
                        // The cache is consulted only after the final timeout. A hit replaces the
                        // timeout result and then passes through the same code checks below, so a
                        // cached valid reply ends the loop.
                        if (cachedResponse.HasValue)
                        {
                            Trace.WriteLineIf( Properties.Settings.Default.Test_LiveLog,
                                log_preamble + "<timed out, use cache>" );
                            convRes = cachedResponse.Value;
                        }
                        else
                        {
                            Trace.WriteLineIf( Properties.Settings.Default.Test_LiveLog,
                                log_preamble + "<timed out>" );
                            break;
                        }
                    }
                    else
                    {
                        Trace.WriteLineIf( Properties.Settings.Default.Test_LiveLog,
                            log_preamble + response.ToASCIIString() );

                        if (convParams.UseCache)
                        {
                            // Every reply that is not a timeout is cached, even an invalid one,
                            // for ten times the read timeout; 500 ms gives 5000 ms. Get still
                            // requires the arguments to match.
                            responseCache.Put( command, convRes, (int)(comm.ReadTimeoutMs * 10.0) );
                        }
                    }

                    // Unimplemented, InvalidOperation and InvalidValue throw at once, without a
                    // retry and whatever OnError says.
                    if (convRes.Code == ResponseCode.Unimplemented)
                    {
                        Exception exc = null;
                        switch (callerType)
                        {
                            case CallerType.Getter: exc = new PropertyNotImplementedException( "", accessorSet: false ); break;
                            case CallerType.Setter: exc = new PropertyNotImplementedException( "", accessorSet: true ); break;
                            case CallerType.Method: exc = new MethodNotImplementedException( "" ); break;
                        }
                        throw exc;
                    }
                    else if (convRes.Code == ResponseCode.InvalidOperation)
                    {
                        throw new InvalidOperationException();
                    }
                    else if (convRes.Code == ResponseCode.InvalidValue)
                    {
                        throw new InvalidValueException();
                    }
                    else if ((convRes.Code != ResponseCode.Ok) ||
                        (convRes.CmdEchoMatches != true) ||
                        ((convRes.ArgsCorrect != null) && (convRes.ArgsCorrect != true)))
                    {
                        // Throw raises an exception at once, Return stops with the invalid result
                        // (IsTimeout stays false), and Retry loops until round_max is reached.
                        if (convParams.OnError == ConverseControl.Throw)
                            throw new DriverException( "Invalid response" );

                        if (convParams.OnError != ConverseControl.Retry)
                            break; // Stop processing response.

                        if (round_count == round_max)
                        {
                            // Response failed validation after multiple attempts.
                            convRes.IsTimeout = true;
                            // Marking the result as a timeout makes the final failure count as a
                            // communication error in the stats and puts it under the OnTimeout
                            // rule below.
                            break;
                        }
                    }
                    else
                    {
                        break; // Break out of retry loop; valid response.
                    }

                    round_count++;
                }
            }
            finally
            {
                stopwatch.Stop();
                // The finally block also runs when an exception is thrown, so every conversation
                // adds exactly one stats entry, with retries equal to attempts minus 1.
                cs.AddData( (uint)stopwatch.ElapsedMilliseconds, (uint)(round_count - 1), communicationError: convRes.IsTimeout );
            }

            // Only Throw is acted on here; Retry and Return both return the timed-out result,
            // because timeout retries were already bounded by round_max.
            if (convRes.IsTimeout && convParams.OnTimeout == ConverseControl.Throw)
            {
                throw new DriverException( "Conversation timeout" );
            }

            return convRes;
        }
        
        /// <summary>
        /// A null response means a timeout, and any unrecognized head becomes Error.
        /// </summary>
        private static ConverseResult ParseConverseResult( byte[] response, string cmd, ArgsChecker argsChecker )
        {
            var convRes = new ConverseResult();

            // Parse response.
            convRes.IsTimeout = (response == null);
            if (convRes.IsTimeout)
                return convRes;

            UnpackedResponse unp = UnpackResponse( response.ToASCIIString() );
            if (unp.Head == "Ok") convRes.Code = ResponseCode.Ok;
            else if (unp.Head == "Unknown") convRes.Code = ResponseCode.Unknown;
            else if (unp.Head == "Unimplemented") convRes.Code = ResponseCode.Unimplemented;
            else if (unp.Head == "InvalidOperation") convRes.Code = ResponseCode.InvalidOperation;
            else if (unp.Head == "InvalidValue") convRes.Code = ResponseCode.InvalidValue;
            else convRes.Code = ResponseCode.Error;

            // The echo must equal the sent command name exactly.
            convRes.CmdEchoMatches = (unp.Cmd == cmd);

            convRes.Args = unp.Args;
            // The checker runs only when the reply had a command field.
            if (convRes.Args != null && argsChecker != null)
                convRes.ArgsCorrect = argsChecker( convRes.Args );

            return convRes;
        }

        public bool ConverseGetBoolean( string cmd, ConverseParams convParams=null )
        {
            var argsChecker = new ArgsChecker( ( Argument[] args ) => args.TypeMatch( typeof( Int32 ) ) );
            ConverseResult convRes = Converse( new Command( cmd ), argsChecker, convParams );
            // The reply must hold exactly one integer argument, and any non-zero value reads as
            // true.
            return convRes.Args[0].ToInteger() != 0;
        }

        public void ConverseSetBoolean( string cmd, bool v, ConverseParams convParams=null )
            => Converse( new Command( cmd, args: v ? 1 : 0 ), argsChecker: null, convParams: convParams );

        public int ConverseGetInteger( string cmd, int min=Int32.MinValue, int max=Int32.MaxValue, ConverseParams convParams=null )
        {
            int v = 0;
            // The checker sets v on each reply it checks, so the returned value comes from the
            // last checked reply; v stays 0 if no reply reached the checker.
            var argsChecker = new ArgsChecker( ( Argument[] args ) =>
            {
                if (!args.TypeMatch( typeof( int ) )) return false;
                v = args[0].ToInteger();
                return (min <= v) && (v <= max);
            } );
            Converse( new Command( cmd ), argsChecker: argsChecker, convParams: convParams );
            return v;
        }

        public void ConverseSetInteger( string cmd, int v, ConverseParams convParams=null )
            => Converse( new Command( cmd, args: v ), argsChecker: null, convParams: convParams );

        public double ConverseGetDouble( string cmd, double min=Double.MinValue, double max=Double.MaxValue, ConverseParams convParams=null )
        {
            double v = 0;
            var argsChecker = new ArgsChecker( ( Argument[] args ) =>
            {
                if (!args.TypeMatch( typeof( double ) )) return false;
                v = args[0].ToDouble();
                return (min <= v) && (v <= max);
            } );
            Converse( new Command( cmd ), argsChecker: argsChecker, convParams: convParams );
            return v;
        }

        public void ConverseSetDouble( string cmd, double v, ConverseParams convParams=null )
            => Converse( new Command( cmd, args: v ), argsChecker: null, convParams: convParams );

        public TEnum ConverseGetEnum<TEnum>( string cmd, ConverseParams convParams=null )
            where TEnum : struct, IConvertible
        {
            var argsChecker = new ArgsChecker( ( Argument[] args ) => args.TypeMatch( typeof( TEnum ) ) );
            ConverseResult convRes = Converse( new Command( cmd ), argsChecker: argsChecker, convParams: convParams );
            // The argument must be an integer that matches a defined member of TEnum.
            return convRes.Args[0].ToEnum<TEnum>();
        }

        public void ConverseSetEnum<TEnum>( string cmd, TEnum v, ConverseParams convParams=null )
            where TEnum : struct, IConvertible
        {
            // Unboxing to int succeeds only when TEnum's underlying type is int.
            int iv = (int)(object)v;
            Converse( new Command( cmd, args: iv ), argsChecker: null, convParams: convParams );
        }

        private static UnpackedResponse UnpackResponse( string rawResponse )
        {
            // Split always returns at least one element, so Head is never null. "Ok" gives a null
            // Cmd and null Args, "Ok,Get" gives empty Args, and "Ok,Get,5,2.5" gives two
            // arguments.
            string[] elements = rawResponse.Split(',');
            var response = new UnpackedResponse()
            {
                Head = (elements.Length < 1) ? null : elements[0],
                Cmd = (elements.Length < 2) ? null : elements[1],
                Args = (elements.Length <= 1) ? null : (
                (elements.Length == 2) ? new Argument[0] :
                    elements.Skip( 2 ).Select( ( string s ) => new Argument( s ) ).ToArray() ),
            };
            return response;
        }

        private static string PackCommand( Command command )
        {
            // Wrapping the name in an Argument rejects a comma in it. Command("Set", 3, 2.5) packs
            // to "Set,3,2.5".
            string cmdStr = new Argument( command.Cmd ).ToString();
            var argsStr = command.Args.Select( ( Argument a ) => a.ToString() );
            return String.Join( ",", (new string[] { cmdStr }).Concat( argsStr ) );
        }
    }
}
