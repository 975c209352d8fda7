/*
 * Reads and sets the on/off state of one channel of a networked switch through its local JSON API,
 * posting signed header-and-payload messages to its /config endpoint. GetPowerState and
 * SetPowerState build a payload for one namespace and hand it to Post. Post signs and serializes
 * the message, sends it through HttpWebRequest for HTTPS or through a hand-built HTTP/1.1 exchange
 * over TcpClient for plain HTTP, then parses and checks the JSON reply. Devices answer different
 * namespaces, so each call first tries the strategy remembered for its host, port, scheme and
 * channel. Failing that, it probes the candidates in a fixed order and remembers the first one
 * that works, in static dictionaries shared by every instance under one lock.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Web.Script.Serialization;

namespace ASCOM.Meross.Switch
{
    internal sealed class MerossClient
    {
        /// <summary>
        /// Each namespace string goes verbatim into the request header and decides which payload
        /// key the device expects: "togglex" for ToggleX, "toggle" for Toggle, and an empty payload
        /// for System.All.
        /// </summary>
        private const string ToggleXNamespace = "Appliance.Control.ToggleX";
        private const string ToggleNamespace = "Appliance.Control.Toggle";
        private const string SystemAllNamespace = "Appliance.System.All";
        /// <summary>
        /// Caps the read timeout after a raw-HTTP SET, so a device that applies the change but
        /// never answers costs at most this long before a synthetic acknowledgement is returned.
        /// </summary>
        private const int SetResponseGraceMilliseconds = 250;
        /// <summary>
        /// One lock guards both strategy dictionaries, because they are static and shared by every
        /// client instance and thread.
        /// </summary>
        private static readonly object StrategySync = new object();
        /// <summary>
        /// Maps a strategy key of the form host|port|https|channel to the read namespace that last
        /// worked. The comparer ignores case, so "Plug" and "plug" share one entry.
        /// </summary>
        private static readonly Dictionary<string, PowerReadStrategy> ReadStrategies = new Dictionary<string, PowerReadStrategy>(StringComparer.OrdinalIgnoreCase);
        private static readonly Dictionary<string, PowerWriteStrategy> WriteStrategies = new Dictionary<string, PowerWriteStrategy>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Every request reads host, port, scheme, key, channel and timeout from here at send time,
        /// so later changes to the object affect later calls.
        /// </summary>
        private readonly DriverSettings settings;
        /// <summary>
        /// Receives a (source, message) pair for diagnostics.
        /// </summary>
        private readonly Action<string, string> trace;
        /// <summary>
        /// Serializes request dictionaries and parses replies into Dictionary&lt;string, object&gt;
        /// for JSON objects and ArrayList for JSON arrays, which the reader methods below rely on.
        /// </summary>
        private readonly JavaScriptSerializer serializer = new JavaScriptSerializer();

        public MerossClient(DriverSettings settings, Action<string, string> trace)
        {
            if (settings == null)
            {
                throw new ArgumentNullException("settings");
            }

            this.settings = settings;
            // A no-op delegate replaces a null trace, so every trace call below can skip its null
            // check.
            this.trace = trace ?? new Action<string, string>(delegate { });
        }

        public bool GetPowerState()
        {
            return GetPowerState(settings.Channel);
        }

        /// <summary>
        /// A cached strategy that throws is forgotten, and the full probe then runs from the start,
        /// so the same strategy gets one more try in its normal position. Only when every namespace
        /// fails does the caller see an exception.
        /// </summary>
        public bool GetPowerState(short channel)
        {
            // The key ties the cached choice to this exact endpoint and channel; channel 0 and
            // channel 1 on the same host are probed and cached separately.
            string strategyKey = BuildStrategyKey(channel);
            PowerReadStrategy knownStrategy = GetPreferredReadStrategy(strategyKey);

            if (knownStrategy != PowerReadStrategy.Unknown)
            {
                try
                {
                    return GetPowerStateByStrategy(knownStrategy, channel);
                }
                catch (Exception ex)
                {
                    trace("MerossClient", "Preferred read strategy failed, retrying full probe: " + ex.Message);
                    // The entry is reset before the probe, so a probe that fails everywhere leaves
                    // no stale preference behind.
                    SetPreferredReadStrategy(strategyKey, PowerReadStrategy.Unknown);
                }
            }

            // The probe order decides which namespace wins when several work. ToggleX is asked
            // first, then the System.All digest, then plain Toggle.
            PowerReadStrategy[] strategies = new[] { PowerReadStrategy.ToggleX, PowerReadStrategy.SystemAll, PowerReadStrategy.Toggle };
            foreach (PowerReadStrategy strategy in strategies)
            {
                try
                {
                    bool state = GetPowerStateByStrategy(strategy, channel);
                    // A strategy is cached only after it has produced a parsed state, so a device
                    // that answers with an error code or unusable JSON is never remembered for it.
                    SetPreferredReadStrategy(strategyKey, strategy);
                    return state;
                }
                catch (Exception ex)
                {
                    trace("MerossClient", strategy + " GET failed: " + ex.Message);
                }
            }

            // The individual namespace errors reach only the trace; the caller gets this single
            // summary exception.
            throw new DriverException("Meross power state could not be read from any supported namespace.");
        }

        public void SetPowerState(bool on)
        {
            SetPowerState(on, settings.Channel);
        }

        /// <summary>
        /// Follows the same cache-then-probe pattern as the read path, but only ToggleX and Toggle
        /// are candidates, because System.All is used here only as a read. Success means the POST
        /// and its reply checks raised no exception; the reply payload is not inspected.
        /// </summary>
        public void SetPowerState(bool on, short channel)
        {
            string strategyKey = BuildStrategyKey(channel);
            PowerWriteStrategy knownStrategy = GetPreferredWriteStrategy(strategyKey);

            if (knownStrategy != PowerWriteStrategy.Unknown)
            {
                try
                {
                    SetPowerStateByStrategy(knownStrategy, on, channel);
                    return;
                }
                catch (Exception ex)
                {
                    trace("MerossClient", "Preferred write strategy failed, retrying fallback path: " + ex.Message);
                    // The write cache is separate from the read cache, so a device can read
                    // through System.All while it writes through Toggle.
                    SetPreferredWriteStrategy(strategyKey, PowerWriteStrategy.Unknown);
                }
            }

            PowerWriteStrategy[] strategies = new[] { PowerWriteStrategy.ToggleX, PowerWriteStrategy.Toggle };
            foreach (PowerWriteStrategy strategy in strategies)
            {
                try
                {
                    SetPowerStateByStrategy(strategy, on, channel);
                    // The cache is updated only after a write that raised nothing. On raw HTTP
                    // that includes a SET whose reply timed out and was replaced by a synthetic
                    // acknowledgement.
                    SetPreferredWriteStrategy(strategyKey, strategy);
                    return;
                }
                catch (Exception ex)
                {
                    trace("MerossClient", strategy + " SET failed: " + ex.Message);
                }
            }

            throw new DriverException("Meross power state could not be written using any supported namespace.");
        }

        /// <summary>
        /// Only tests whether the device accepts a request signed with an empty key; no key is ever
        /// read from the device. Success returns an empty key with a message, and any exception
        /// becomes a Failure with a text chosen from the exception type.
        /// </summary>
        public MerossKeyDiscoveryResult FindDeviceKeyFromIp()
        {
            try
            {
                // A separate client carries a copy of the settings with DeviceKey set to empty, so
                // the configured key never goes into the signature. The trace sink is shared, and
                // the strategy caches are untouched because Post is called directly.
                MerossClient client = new MerossClient(new DriverSettings
                {
                    Host = settings.Host,
                    Port = settings.Port,
                    UseHttps = settings.UseHttps,
                    DeviceKey = string.Empty,
                    Channel = settings.Channel,
                    SwitchName = settings.SwitchName,
                    TimeoutMilliseconds = settings.TimeoutMilliseconds,
                    TraceEnabled = settings.TraceEnabled
                }, trace);

                // The reply content is ignored. Reaching the next line means the transport
                // succeeded, the reply parsed as a JSON object, and ValidateHeader found no
                // non-200 code.
                client.Post(SystemAllNamespace, "GET", new Dictionary<string, object>());
                return MerossKeyDiscoveryResult.Success(string.Empty, "この機器は空のMeross keyでローカルAPIに接続できました。Meross key欄を空に設定します。");
            }
            catch (Exception ex)
            {
                return MerossKeyDiscoveryResult.Failure(BuildKeyDiscoveryFailureMessage(ex));
            }
        }

        /// <summary>
        /// Picks a user-facing text from the exception. A direct or inner
        /// ProtocolViolationException and other errors get a base explanation plus details. A
        /// timeout, connect failure or name-resolution failure gets a connectivity message without
        /// the base text.
        /// </summary>
        private static string BuildKeyDiscoveryFailureMessage(Exception ex)
        {
            string baseMessage = "IPアドレスだけからMeross keyは取得できません。" + Environment.NewLine +
                "保護されたMeross機器は、正しいMeross keyがないローカルAPI要求を拒否します。" + Environment.NewLine +
                "Merossアカウント/ユーザーのDeviceKey、またはアプリデータから取得した署名キーを手動入力してください。";

            ProtocolViolationException protocolViolation = ex as ProtocolViolationException;
            if (protocolViolation != null)
            {
                return baseMessage + Environment.NewLine + Environment.NewLine +
                    "今回の応答: HTTPとして解釈できない応答でした。空キー要求が拒否された時によく出ます。" + Environment.NewLine +
                    "詳細: " + protocolViolation.Message;
            }

            WebException webException = ex as WebException;
            if (webException != null)
            {
                // The timeout status also covers the WebException that ConnectWithTimeout throws
                // when the TCP connect does not finish in time.
                if (webException.Status == WebExceptionStatus.Timeout)
                {
                    return "指定IPへ接続できませんでした。IPアドレス、Port、HTTPS設定、同じLANにいるかを確認してください。" +
                        Environment.NewLine + Environment.NewLine + "詳細: " + webException.Message;
                }

                if (webException.Status == WebExceptionStatus.ConnectFailure || webException.Status == WebExceptionStatus.NameResolutionFailure)
                {
                    return "指定IP/ホストへ接続できませんでした。IPアドレスとPortを確認してください。" +
                        Environment.NewLine + Environment.NewLine + "詳細: " + webException.Message;
                }

                // HttpWebRequest can wrap a malformed reply as a WebException whose inner
                // exception is a ProtocolViolationException; this branch gives it the same text as
                // the direct case.
                if (webException.InnerException is ProtocolViolationException)
                {
                    return baseMessage + Environment.NewLine + Environment.NewLine +
                        "今回の応答: HTTPとして解釈できない応答でした。空キー要求が拒否された時によく出ます。" + Environment.NewLine +
                        "詳細: " + webException.InnerException.Message;
                }
            }

            // Every other exception, including a DriverException carrying a non-200 device code,
            // gets the base explanation and its own message.
            return baseMessage + Environment.NewLine + Environment.NewLine + "詳細: " + ex.Message;
        }

        /// <summary>
        /// Builds the GET payload for one namespace and pulls the state out of its reply. For
        /// ToggleX and channel 2 the payload is {"togglex":{"channel":2}}, and the state is read
        /// from payload.togglex in the reply.
        /// </summary>
        private bool GetPowerStateByStrategy(PowerReadStrategy strategy, short channel)
        {
            switch (strategy)
            {
                case PowerReadStrategy.ToggleX:
                    {
                        Dictionary<string, object> get = new Dictionary<string, object>();
                        get.Add("channel", channel);

                        Dictionary<string, object> getPayload = new Dictionary<string, object>();
                        getPayload.Add("togglex", get);

                        Dictionary<string, object> response = Post(ToggleXNamespace, "GET", getPayload);
                        return ReadOnOff(response, "togglex", channel);
                    }
                case PowerReadStrategy.SystemAll:
                    {
                        // System.All takes no channel in the request; the channel is chosen from
                        // the digest in the reply instead.
                        Dictionary<string, object> response = Post(SystemAllNamespace, "GET", new Dictionary<string, object>());
                        return ReadDigestOnOff(response, channel);
                    }
                case PowerReadStrategy.Toggle:
                    {
                        Dictionary<string, object> get = new Dictionary<string, object>();
                        get.Add("channel", channel);

                        Dictionary<string, object> getPayload = new Dictionary<string, object>();
                        getPayload.Add("toggle", get);

                        Dictionary<string, object> response = Post(ToggleNamespace, "GET", getPayload);
                        return ReadOnOff(response, "toggle", channel);
                    }
                default:
                    // Reached only for Unknown, which callers never pass because they check for it
                    // first.
                    throw new DriverException("Unsupported Meross read strategy.");
            }
        }

        /// <summary>
        /// Sends {"togglex" or "toggle": {"channel": n, "onoff": 1 or 0}} as a SET. For on=true and
        /// channel 0 the ToggleX payload is {"togglex":{"channel":0,"onoff":1}}. The reply is
        /// discarded after Post has validated it.
        /// </summary>
        private void SetPowerStateByStrategy(PowerWriteStrategy strategy, bool on, short channel)
        {
            switch (strategy)
            {
                case PowerWriteStrategy.ToggleX:
                    {
                        Dictionary<string, object> set = new Dictionary<string, object>();
                        set.Add("channel", channel);
                        set.Add("onoff", on ? 1 : 0);

                        Dictionary<string, object> setPayload = new Dictionary<string, object>();
                        setPayload.Add("togglex", set);

                        Post(ToggleXNamespace, "SET", setPayload);
                        return;
                    }
                case PowerWriteStrategy.Toggle:
                    {
                        Dictionary<string, object> set = new Dictionary<string, object>();
                        set.Add("channel", channel);
                        set.Add("onoff", on ? 1 : 0);

                        Dictionary<string, object> setPayload = new Dictionary<string, object>();
                        setPayload.Add("toggle", set);

                        Post(ToggleNamespace, "SET", setPayload);
                        return;
                    }
                default:
                    throw new DriverException("Unsupported Meross write strategy.");
            }
        }

        /// <summary>
        /// For host "plug", port 80, plain HTTP and channel 1 this yields "plug|80|0|1". A null
        /// host becomes an empty first field, and the invariant culture keeps the numbers free of
        /// locale formatting.
        /// </summary>
        private string BuildStrategyKey(short channel)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}|{1}|{2}|{3}", settings.Host ?? string.Empty, settings.Port, settings.UseHttps ? 1 : 0, channel);
        }

        /// <summary>
        /// Returns Unknown when nothing is cached, which is also the value the reset paths store.
        /// Callers treat a cached Unknown the same as a missing entry.
        /// </summary>
        private static PowerReadStrategy GetPreferredReadStrategy(string key)
        {
            lock (StrategySync)
            {
                PowerReadStrategy strategy;
                return ReadStrategies.TryGetValue(key, out strategy) ? strategy : PowerReadStrategy.Unknown;
            }
        }

        private static void SetPreferredReadStrategy(string key, PowerReadStrategy strategy)
        {
            lock (StrategySync)
            {
                ReadStrategies[key] = strategy;
            }
        }

        private static PowerWriteStrategy GetPreferredWriteStrategy(string key)
        {
            lock (StrategySync)
            {
                PowerWriteStrategy strategy;
                return WriteStrategies.TryGetValue(key, out strategy) ? strategy : PowerWriteStrategy.Unknown;
            }
        }

        private static void SetPreferredWriteStrategy(string key, PowerWriteStrategy strategy)
        {
            lock (StrategySync)
            {
                WriteStrategies[key] = strategy;
            }
        }

        /// <summary>
        /// Wraps the payload in a signed envelope, sends it, and returns the parsed reply object.
        /// It throws DriverException when no host is set, when the reply is not a JSON object, or
        /// when the reply header carries a code other than 200. Transport errors propagate from the
        /// send helpers.
        /// </summary>
        private Dictionary<string, object> Post(string namespaceName, string method, Dictionary<string, object> payload)
        {
            if (string.IsNullOrWhiteSpace(settings.Host))
            {
                throw new DriverException("Meross host is not configured.");
            }

            // One clock reading feeds both the seconds and milliseconds timestamps, so they always
            // describe the same instant.
            DateTimeOffset now = DateTimeOffset.UtcNow;
            long timestamp = ToUnixTimeSeconds(now);
            // The "N" format gives 32 hex digits without dashes, and these exact characters are
            // part of the signed string.
            string messageId = Guid.NewGuid().ToString("N");

            Dictionary<string, object> header = new Dictionary<string, object>();
            header.Add("messageId", messageId);
            header.Add("namespace", namespaceName);
            header.Add("method", method);
            header.Add("payloadVersion", 1);
            header.Add("from", "http://localhost/config");
            header.Add("timestamp", timestamp);
            header.Add("timestampMs", ToUnixTimeMilliseconds(now));
            // The signature is the lowercase MD5 hex of messageId + key + timestamp in seconds. A
            // null key is signed as an empty string, which is how FindDeviceKeyFromIp probes.
            header.Add("sign", Md5Hex(messageId + (settings.DeviceKey ?? string.Empty) + timestamp.ToString()));

            Dictionary<string, object> requestObject = new Dictionary<string, object>();
            requestObject.Add("header", header);
            // A null payload is sent as an empty JSON object, so the "payload" member is always
            // present.
            requestObject.Add("payload", payload ?? new Dictionary<string, object>());

            string requestJson = serializer.Serialize(requestObject);
            // UriBuilder turns "config" into the path /config, the same path the raw HTTP request
            // line hard-codes.
            Uri uri = new UriBuilder(settings.UseHttps ? "https" : "http", settings.Host, settings.Port, "config").Uri;
            trace("MerossClient", method + " " + namespaceName + " -> " + uri?.ToString());

            byte[] bytes = Encoding.UTF8.GetBytes(requestJson);
            // Tolerating a missing reply applies only to SET, and only on the raw HTTP path; the
            // HTTPS path ignores this flag and lets any timeout propagate.
            bool allowMissingResponse = string.Equals(method, "SET", StringComparison.OrdinalIgnoreCase);
            string responseJson = settings.UseHttps
                ? SendWithHttpWebRequest(uri, bytes)
                : SendWithRawHttp(settings.Host, settings.Port, bytes, namespaceName, method, allowMissingResponse);
            // Text that is not JSON makes DeserializeObject throw before the type check, so a
            // parse failure propagates as the serializer's own exception.
            object parsed = serializer.DeserializeObject(responseJson);

            Dictionary<string, object> responseObject = parsed as Dictionary<string, object>;
            if (responseObject == null)
            {
                throw new DriverException("Meross response was not a JSON object.");
            }

            ValidateHeader(responseObject);
            return responseObject;
        }

        /// <summary>
        /// Each HTTPS request uses its own HTTP/1.0 connection with no proxy and no 100-continue
        /// handshake. The configured timeout applies both to getting the response and to each
        /// stream read or write.
        /// </summary>
        private string SendWithHttpWebRequest(Uri uri, byte[] bytes)
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(uri);
            request.Method = "POST";
            request.ContentType = "application/json";
            request.Accept = "application/json";
            // Keep-alive off, HTTP/1.0 and a zero lease timeout together stop the service point
            // from reusing a connection for the next call.
            request.KeepAlive = false;
            request.Proxy = null;
            request.ProtocolVersion = HttpVersion.Version10;
            request.Timeout = settings.TimeoutMilliseconds;
            request.ReadWriteTimeout = settings.TimeoutMilliseconds;
            request.ServicePoint.Expect100Continue = false;
            request.ServicePoint.UseNagleAlgorithm = false;
            request.ServicePoint.ConnectionLeaseTimeout = 0;
            request.ContentLength = bytes.Length;

            using (Stream requestStream = request.GetRequestStream())
            {
                requestStream.Write(bytes, 0, bytes.Length);
            }

            // HttpWebRequest throws a WebException on an error status, so unlike the raw path no
            // separate status check happens here. A null response stream reads as an empty string,
            // which then fails JSON parsing in Post.
            using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
            using (Stream stream = response.GetResponseStream())
            using (StreamReader reader = new StreamReader(stream ?? Stream.Null, Encoding.UTF8))
            {
                return reader.ReadToEnd();
            }
        }

        /// <summary>
        /// Writes the request by hand over a TCP socket and parses the reply with the raw HTTP
        /// readers below. For a SET, a reply that never comes or is cut off is turned into a
        /// synthetic acknowledgement instead of an error.
        /// </summary>
        private string SendWithRawHttp(string host, int port, byte[] body, string namespaceName, string method, bool allowMissingResponse)
        {
            using (TcpClient client = new TcpClient())
            {
                client.SendTimeout = settings.TimeoutMilliseconds;
                client.ReceiveTimeout = settings.TimeoutMilliseconds;
                ConnectWithTimeout(client, host, port, settings.TimeoutMilliseconds);

                using (NetworkStream stream = client.GetStream())
                {
                    stream.ReadTimeout = settings.TimeoutMilliseconds;
                    stream.WriteTimeout = settings.TimeoutMilliseconds;

                    // "Connection: close" asks the device to end the stream after its reply, and
                    // the read-until-closed fallback in ReadRawHttpResponse depends on that end of
                    // stream.
                    string header = "POST /config HTTP/1.1\r\n" +
                                    "Host: " + host + "\r\n" +
                                    "Content-Type: application/json\r\n" +
                                    "Accept: application/json\r\n" +
                                    "Connection: close\r\n" +
                                    "Content-Length: " + body.Length.ToString() + "\r\n\r\n";

                    byte[] headerBytes = Encoding.ASCII.GetBytes(header);
                    stream.Write(headerBytes, 0, headerBytes.Length);
                    stream.Write(body, 0, body.Length);

                    // With a 5000 ms configured timeout the SET reply wait drops to 250 ms. With a
                    // 100 ms timeout it stays at 100 ms.
                    if (allowMissingResponse)
                    {
                        stream.ReadTimeout = Math.Min(settings.TimeoutMilliseconds, SetResponseGraceMilliseconds);
                    }

                    try
                    {
                        return ReadRawHttpResponse(stream);
                    }
                    catch (Exception ex)
                    {
                        // Any other error, or any error after a GET, propagates unchanged, so
                        // reads never return a fabricated state.
                        if (!allowMissingResponse || !IsMissingResponseAfterWrite(ex))
                        {
                            throw;
                        }

                        trace("MerossClient", method + " " + namespaceName + " completed without a readable response: " + ex.Message);
                        // The fake reply has no "code", so ValidateHeader accepts it.
                        return BuildSyntheticAckResponse(namespaceName, method);
                    }
                }
            }
        }

        /// <summary>
        /// Produces a reply shaped like the device's own: the header repeats the namespace, and the
        /// method gets "ACK" appended, so "SET" becomes "SETACK". A fresh messageId is added and
        /// the payload is empty.
        /// </summary>
        private string BuildSyntheticAckResponse(string namespaceName, string method)
        {
            Dictionary<string, object> header = new Dictionary<string, object>();
            header.Add("namespace", namespaceName);
            header.Add("method", method + "ACK");
            header.Add("messageId", Guid.NewGuid().ToString("N"));

            Dictionary<string, object> response = new Dictionary<string, object>();
            response.Add("header", header);
            response.Add("payload", new Dictionary<string, object>());
            return serializer.Serialize(response);
        }

        /// <summary>
        /// Decides which read failures after a written SET count as "the device gave no reply". Any
        /// I/O or socket error qualifies, as do the WebException statuses for timeout, closed
        /// connection and receive failure. Beyond those, only the DriverException raised when the
        /// stream closes before any byte arrives counts.
        /// </summary>
        private static bool IsMissingResponseAfterWrite(Exception ex)
        {
            if (ex is IOException || ex is SocketException)
            {
                return true;
            }

            WebException webException = ex as WebException;
            if (webException != null)
            {
                return webException.Status == WebExceptionStatus.Timeout ||
                       webException.Status == WebExceptionStatus.ConnectionClosed ||
                       webException.Status == WebExceptionStatus.ReceiveFailure;
            }

            DriverException driverException = ex as DriverException;
            // This matches the text of the DriverException thrown in ReadRawHttpResponse when no
            // bytes arrive. Rewording that message changes this result, so the two must be edited
            // together.
            return driverException != null && driverException.Message.IndexOf("closed the connection without a response", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// Subtracts the Unix epoch and truncates toward zero, so 12.9 seconds past a whole second
        /// becomes 12. The millisecond version below truncates in the same way.
        /// </summary>
        private static long ToUnixTimeSeconds(DateTimeOffset value)
        {
            return (long)(value.ToUniversalTime() - new DateTimeOffset(1970, 1, 1, 0, 0, 0, TimeSpan.Zero)).TotalSeconds;
        }

        private static long ToUnixTimeMilliseconds(DateTimeOffset value)
        {
            return (long)(value.ToUniversalTime() - new DateTimeOffset(1970, 1, 1, 0, 0, 0, TimeSpan.Zero)).TotalMilliseconds;
        }

        /// <summary>
        /// Starts an asynchronous connect and waits on its handle. On timeout it closes the client
        /// and throws a WebException with status Timeout. Otherwise EndConnect either completes the
        /// connection or rethrows the connect error, typically a SocketException. The wait handle
        /// is closed on every path.
        /// </summary>
        private static void ConnectWithTimeout(TcpClient client, string host, int port, int timeoutMilliseconds)
        {
            IAsyncResult asyncResult = client.BeginConnect(host, port, null, null);
            try
            {
                if (!asyncResult.AsyncWaitHandle.WaitOne(timeoutMilliseconds))
                {
                    client.Close();
                    throw new WebException("Timed out connecting to Meross host " + host + ":" + port.ToString() + ".", WebExceptionStatus.Timeout);
                }

                client.EndConnect(asyncResult);
            }
            finally
            {
                asyncResult.AsyncWaitHandle.Close();
            }
        }

        /// <summary>
        /// First reads until a blank line ends the headers, then checks the status line. It then
        /// takes the body in one of three ways: by Content-Length, by chunked framing, or by
        /// reading until the device closes the stream or the read times out. The body is finally
        /// trimmed to its outer JSON object.
        /// </summary>
        private static string ReadRawHttpResponse(NetworkStream stream)
        {
            using (MemoryStream memory = new MemoryStream())
            {
                byte[] buffer = new byte[4096];
                int headerEnd = -1;
                int separatorLength = 0;

                while (headerEnd < 0)
                {
                    // The first read may throw, because a timeout with nothing received is a real
                    // failure and lets a SET fall back to its acknowledgement. Once some bytes
                    // have arrived, an IOException simply ends the header loop.
                    int read = ReadFromStream(stream, buffer, memory.Length > 0);
                    if (read <= 0)
                    {
                        break;
                    }

                    memory.Write(buffer, 0, read);
                    // The whole buffer is rescanned after each read, so a separator split across
                    // two reads is still found. GetBuffer can be longer than the data written,
                    // which is why the real length is passed in.
                    headerEnd = FindHeaderEnd(memory.GetBuffer(), (int)memory.Length, out separatorLength);

                    // Headers larger than 64 KiB without a blank line are refused, which bounds
                    // memory use when a device streams data that is not HTTP.
                    if (headerEnd < 0 && memory.Length > 65536)
                    {
                        throw new DriverException("Meross HTTP response headers were too large.");
                    }
                }

                // Either the connection closed at once or the first read returned zero bytes.
                // IsMissingResponseAfterWrite recognises this message.
                if (memory.Length == 0)
                {
                    throw new DriverException("Meross device closed the connection without a response.");
                }

                // No header separator was ever found, so the whole text goes to
                // ExtractResponseBody. That method finds no separator either and ends up taking
                // the first '{' to the last '}'.
                if (headerEnd < 0)
                {
                    return ExtractResponseBody(Encoding.UTF8.GetString(memory.ToArray()));
                }

                byte[] data = memory.GetBuffer();
                string responseHeader = Encoding.ASCII.GetString(data, 0, headerEnd);
                ValidateHttpStatus(responseHeader);

                // For "HTTP/1.1 200 OK\r\n\r\n{...}" the header ends at index 15, the separator is
                // 4 bytes long, and the body starts at 19.
                int bodyStart = headerEnd + separatorLength;
                int contentLength = TryReadContentLength(responseHeader);

                // Waits until header plus Content-Length bytes have arrived and throws if the
                // stream ends first. Only exactly contentLength bytes are decoded, so extra bytes
                // after the body are ignored.
                if (contentLength >= 0)
                {
                    ReadUntilBodyLength(stream, memory, buffer, bodyStart + contentLength);
                    return ExtractJsonText(Encoding.UTF8.GetString(memory.GetBuffer(), bodyStart, contentLength));
                }

                // The check needs exactly one space after the colon; another spacing falls through
                // to reading until close.
                bool chunked = responseHeader.IndexOf("Transfer-Encoding: chunked", StringComparison.OrdinalIgnoreCase) >= 0;
                if (chunked)
                {
                    while (true)
                    {
                        // The whole accumulated body is re-decoded after every read until the
                        // framing is complete, so a reply that ends with a zero-size chunk returns
                        // without waiting for the connection to close.
                        int bodyLength = (int)memory.Length - bodyStart;
                        string partialBody = bodyLength > 0 ? Encoding.UTF8.GetString(memory.GetBuffer(), bodyStart, bodyLength) : string.Empty;
                        if (IsCompleteChunkedBody(partialBody))
                        {
                            return ExtractJsonText(DecodeChunkedBody(partialBody));
                        }

                        int read = ReadFromStream(stream, buffer, false);
                        if (read <= 0)
                        {
                            break;
                        }

                        memory.Write(buffer, 0, read);
                    }
                }

                // Reached when there is no Content-Length and either the body is not chunked or
                // the stream ended before the chunked body was complete. Reading goes on until end
                // of stream, and a read timeout also counts as the end.
                while (true)
                {
                    int read = ReadFromStream(stream, buffer, true);
                    if (read <= 0)
                    {
                        break;
                    }

                    memory.Write(buffer, 0, read);
                }

                int finalBodyLength = (int)memory.Length - bodyStart;
                string rawBody = finalBodyLength > 0 ? Encoding.UTF8.GetString(memory.GetBuffer(), bodyStart, finalBodyLength) : string.Empty;
                if (chunked)
                {
                    // A chunked body still incomplete at close is decoded as far as possible;
                    // DecodeChunkedBody returns the raw text when it cannot frame it, and
                    // ExtractJsonText then searches that text.
                    rawBody = DecodeChunkedBody(rawBody);
                }

                return ExtractJsonText(rawBody);
            }
        }

        /// <summary>
        /// A NetworkStream read timeout surfaces as an IOException. With allowPartialResponse the
        /// timeout is reported as zero bytes read, which the callers treat as end of stream.
        /// </summary>
        private static int ReadFromStream(NetworkStream stream, byte[] buffer, bool allowPartialResponse)
        {
            try
            {
                return stream.Read(buffer, 0, buffer.Length);
            }
            catch (IOException)
            {
                if (allowPartialResponse)
                {
                    return 0;
                }

                throw;
            }
        }

        /// <summary>
        /// Reads until the buffer holds at least expectedLength bytes. A timeout propagates,
        /// because partial reads are not allowed here, while a clean close before that length
        /// throws DriverException.
        /// </summary>
        private static void ReadUntilBodyLength(NetworkStream stream, MemoryStream memory, byte[] buffer, int expectedLength)
        {
            while (memory.Length < expectedLength)
            {
                int read = ReadFromStream(stream, buffer, false);
                if (read <= 0)
                {
                    break;
                }

                memory.Write(buffer, 0, read);
            }

            if (memory.Length < expectedLength)
            {
                throw new DriverException("Meross device closed the connection before the full response was received.");
            }
        }

        /// <summary>
        /// Returns the index where the headers end and sets the separator length. A CRLFCRLF
        /// anywhere wins over a bare LFLF, even when the LFLF comes earlier. Without either it
        /// returns -1 with a length of 0.
        /// </summary>
        private static int FindHeaderEnd(byte[] buffer, int length, out int separatorLength)
        {
            for (int i = 0; i <= length - 4; i++)
            {
                if (buffer[i] == 13 && buffer[i + 1] == 10 && buffer[i + 2] == 13 && buffer[i + 3] == 10)
                {
                    separatorLength = 4;
                    return i;
                }
            }

            for (int i = 0; i <= length - 2; i++)
            {
                if (buffer[i] == 10 && buffer[i + 1] == 10)
                {
                    separatorLength = 2;
                    return i;
                }
            }

            separatorLength = 0;
            return -1;
        }

        /// <summary>
        /// Returns the first Content-Length value, or -1 when the header is missing, not a number
        /// or negative; -1 sends the caller to the chunked or read-until-close handling.
        /// </summary>
        private static int TryReadContentLength(string header)
        {
            using (StringReader reader = new StringReader(header))
            {
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    if (line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase))
                    {
                        int parsed;
                        return int.TryParse(line.Substring("Content-Length:".Length).Trim(), out parsed) && parsed >= 0 ? parsed : -1;
                    }
                }
            }

            return -1;
        }

        /// <summary>
        /// Walks chunk-size lines to see whether a zero-size chunk has arrived. For
        /// "5\r\nhello\r\n0\r\n\r\n" it reads size 5, skips to index 3, jumps 5 characters to index
        /// 8, passes the CRLF to index 10, then reads "0" and returns true. Any size line or chunk
        /// that is not complete yet returns false.
        /// </summary>
        private static bool IsCompleteChunkedBody(string body)
        {
            int position = 0;

            while (position < body.Length)
            {
                int lineEnd = body.IndexOf("\r\n", position, StringComparison.Ordinal);
                int separatorLength = 2;
                if (lineEnd < 0)
                {
                    lineEnd = body.IndexOf('\n', position);
                    separatorLength = 1;
                }

                if (lineEnd < 0)
                {
                    return false;
                }

                // Chunk extensions after ';' are dropped before the hex size is parsed.
                string sizeLine = body.Substring(position, lineEnd - position).Trim();
                int extensionIndex = sizeLine.IndexOf(';');
                if (extensionIndex >= 0)
                {
                    sizeLine = sizeLine.Substring(0, extensionIndex);
                }

                int chunkSize;
                if (!int.TryParse(sizeLine, NumberStyles.HexNumber, null, out chunkSize))
                {
                    return false;
                }

                position = lineEnd + separatorLength;
                // The terminating zero chunk counts as complete without waiting for trailers or
                // the final blank line.
                if (chunkSize == 0)
                {
                    return true;
                }

                if (position + chunkSize > body.Length)
                {
                    return false;
                }

                position += chunkSize;
                // Each chunk must be followed by a CRLF or LF already received; otherwise more
                // data is awaited.
                if (position + 1 < body.Length && body[position] == '\r' && body[position + 1] == '\n')
                {
                    position += 2;
                }
                else if (position < body.Length && body[position] == '\n')
                {
                    position += 1;
                }
                else
                {
                    return false;
                }
            }

            return false;
        }

        /// <summary>
        /// Handles a reply whose header separator was not found during streaming. Text that does
        /// not start with "HTTP/" is treated as a bare body. Otherwise the headers are split off,
        /// their status is checked, the body is unchunked when its header says chunked, and the
        /// JSON object is then cut out.
        /// </summary>
        private static string ExtractResponseBody(string rawResponse)
        {
            if (string.IsNullOrWhiteSpace(rawResponse))
            {
                throw new DriverException("Meross response was empty.");
            }

            string trimmed = rawResponse.TrimStart();
            if (!trimmed.StartsWith("HTTP/", StringComparison.OrdinalIgnoreCase))
            {
                return ExtractJsonText(rawResponse);
            }

            int separatorIndex = rawResponse.IndexOf("\r\n\r\n", StringComparison.Ordinal);
            int separatorLength = 4;
            if (separatorIndex < 0)
            {
                separatorIndex = rawResponse.IndexOf("\n\n", StringComparison.Ordinal);
                separatorLength = 2;
            }

            if (separatorIndex < 0)
            {
                return ExtractJsonText(rawResponse);
            }

            string header = rawResponse.Substring(0, separatorIndex);
            string body = rawResponse.Substring(separatorIndex + separatorLength);
            ValidateHttpStatus(header);

            if (header.IndexOf("Transfer-Encoding: chunked", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                body = DecodeChunkedBody(body);
            }

            return ExtractJsonText(body);
        }

        /// <summary>
        /// Throws only for a status code of 400 or more parsed from the second space-separated
        /// token. For "HTTP/1.1 404 Not Found" the token is "404" and the call throws, while an
        /// empty or malformed status line passes.
        /// </summary>
        private static void ValidateHttpStatus(string header)
        {
            using (StringReader reader = new StringReader(header))
            {
                string statusLine = reader.ReadLine();
                if (string.IsNullOrWhiteSpace(statusLine))
                {
                    return;
                }

                string[] parts = statusLine.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                int statusCode;
                if (parts.Length >= 2 && int.TryParse(parts[1], out statusCode) && statusCode >= 400)
                {
                    throw new DriverException("Meross HTTP response returned status " + statusCode.ToString() + ".");
                }
            }
        }

        /// <summary>
        /// Returns the span from the first '{' to the last '}', so text around a single object is
        /// dropped. For "xx{\"a\":1}\r\n" it returns {"a":1}.
        /// </summary>
        private static string ExtractJsonText(string value)
        {
            int objectStart = value.IndexOf('{');
            int objectEnd = value.LastIndexOf('}');
            if (objectStart < 0 || objectEnd < objectStart)
            {
                throw new DriverException("Meross response did not contain JSON.");
            }

            return value.Substring(objectStart, objectEnd - objectStart + 1);
        }

        /// <summary>
        /// Joins chunk data until a zero-size chunk or until no line break is left. Lengths are
        /// counted in characters of the already decoded string, so they match the byte sizes only
        /// for ASCII bodies. An unparsable size or a truncated chunk returns the input unchanged,
        /// so ExtractJsonText still gets to search it.
        /// </summary>
        private static string DecodeChunkedBody(string body)
        {
            StringBuilder decoded = new StringBuilder();
            int position = 0;

            while (position < body.Length)
            {
                int lineEnd = body.IndexOf("\r\n", position, StringComparison.Ordinal);
                int separatorLength = 2;
                if (lineEnd < 0)
                {
                    lineEnd = body.IndexOf('\n', position);
                    separatorLength = 1;
                }

                if (lineEnd < 0)
                {
                    break;
                }

                string sizeLine = body.Substring(position, lineEnd - position).Trim();
                int extensionIndex = sizeLine.IndexOf(';');
                if (extensionIndex >= 0)
                {
                    sizeLine = sizeLine.Substring(0, extensionIndex);
                }

                int chunkSize;
                if (!int.TryParse(sizeLine, NumberStyles.HexNumber, null, out chunkSize))
                {
                    return body;
                }

                position = lineEnd + separatorLength;
                if (chunkSize == 0)
                {
                    break;
                }

                if (position + chunkSize > body.Length)
                {
                    return body;
                }

                decoded.Append(body.Substring(position, chunkSize));
                position += chunkSize;

                // A chunk without a following line break is not rejected here; the next size line
                // is simply read from that position.
                if (position + 1 < body.Length && body[position] == '\r' && body[position + 1] == '\n')
                {
                    position += 2;
                }
                else if (position < body.Length && body[position] == '\n')
                {
                    position += 1;
                }
            }

            return decoded.ToString();
        }

        /// <summary>
        /// Rejects a reply whose header holds a code other than 200, using the header's message
        /// when there is one. A reply without a header or without a code passes, which is what lets
        /// the synthetic acknowledgement through.
        /// </summary>
        private static void ValidateHeader(Dictionary<string, object> responseObject)
        {
            Dictionary<string, object> header = GetDictionary(responseObject, "header");
            if (header == null || !header.ContainsKey("code"))
            {
                return;
            }

            int code = Convert.ToInt32(header["code"]);
            if (code != 200)
            {
                string message = header.ContainsKey("message") ? Convert.ToString(header["message"]) : "No message";
                throw new DriverException("Meross returned code " + code.ToString() + ": " + message);
            }
        }

        /// <summary>
        /// Requires payload.&lt;propertyName&gt;, for example payload.togglex, and hands its value
        /// to ReadOnOffValue for the channel match.
        /// </summary>
        private static bool ReadOnOff(Dictionary<string, object> response, string propertyName, short channel)
        {
            Dictionary<string, object> payload = GetDictionary(response, "payload");
            if (payload == null)
            {
                throw new DriverException("Meross response did not contain payload.");
            }

            object value;
            if (!payload.TryGetValue(propertyName, out value))
            {
                throw new DriverException("Meross response did not contain payload." + propertyName + ".");
            }

            return ReadOnOffValue(value, channel);
        }

        /// <summary>
        /// Follows payload.all.digest. A missing level at any depth yields null through
        /// GetDictionary and ends in the digest error. In the digest, "togglex" is checked first
        /// and "toggle" only when it is absent.
        /// </summary>
        private static bool ReadDigestOnOff(Dictionary<string, object> response, short channel)
        {
            Dictionary<string, object> payload = GetDictionary(response, "payload");
            Dictionary<string, object> all = GetDictionary(payload, "all");
            Dictionary<string, object> digest = GetDictionary(all, "digest");
            if (digest == null)
            {
                throw new DriverException("Meross System.All response did not contain digest.");
            }

            object value;
            if (digest.TryGetValue("togglex", out value))
            {
                return ReadOnOffValue(value, channel);
            }

            if (digest.TryGetValue("toggle", out value))
            {
                return ReadOnOffValue(value, channel);
            }

            throw new DriverException("Meross digest did not contain toggle state.");
        }

        /// <summary>
        /// A single object is read directly, whatever channel it names. For an array, the first
        /// object that either matches the channel or has no channel field wins. With
        /// [{"channel":0,"onoff":1},{"channel":1,"onoff":0}] channel 1 gives false. Any other
        /// shape, or an array with no match, throws.
        /// </summary>
        private static bool ReadOnOffValue(object value, short channel)
        {
            Dictionary<string, object> dictionary = value as Dictionary<string, object>;
            if (dictionary != null)
            {
                return ReadOnOffFromDictionary(dictionary);
            }

            ArrayList list = value as ArrayList;
            if (list != null)
            {
                foreach (object item in list)
                {
                    Dictionary<string, object> itemDictionary = item as Dictionary<string, object>;
                    if (itemDictionary != null)
                    {
                        object itemChannel;
                        if (!itemDictionary.TryGetValue("channel", out itemChannel) || Convert.ToInt32(itemChannel) == channel)
                        {
                            return ReadOnOffFromDictionary(itemDictionary);
                        }
                    }
                }
            }

            throw new DriverException("Meross toggle state was not found for channel " + channel.ToString() + ".");
        }

        private static bool ReadOnOffFromDictionary(Dictionary<string, object> dictionary)
        {
            object onOffValue;
            if (!dictionary.TryGetValue("onoff", out onOffValue))
            {
                throw new DriverException("Meross toggle state did not contain onoff.");
            }

            // Any non-zero onoff counts as on, so 1 gives true and 0 gives false. A value that
            // cannot be converted makes Convert throw.
            return Convert.ToInt32(onOffValue) != 0;
        }

        /// <summary>
        /// Returns null for a null input, a missing key or a value that is not an object, so
        /// lookups can be chained without checks in between.
        /// </summary>
        private static Dictionary<string, object> GetDictionary(Dictionary<string, object> dictionary, string key)
        {
            if (dictionary == null)
            {
                return null;
            }

            object value;
            if (!dictionary.TryGetValue(key, out value))
            {
                return null;
            }

            return value as Dictionary<string, object>;
        }

        /// <summary>
        /// Hashes the UTF-8 bytes and writes each byte as two lowercase hex digits, giving 32
        /// characters.
        /// </summary>
        private static string Md5Hex(string value)
        {
            using (MD5 md5 = MD5.Create())
            {
                byte[] hash = md5.ComputeHash(Encoding.UTF8.GetBytes(value));
                StringBuilder sb = new StringBuilder(hash.Length * 2);
                foreach (byte b in hash)
                {
                    sb.Append(b.ToString("x2"));
                }

                return sb.ToString();
            }
        }

        /// <summary>
        /// Unknown is the default value and marks "no cached choice"; the other members name the
        /// namespace tried, in the order the read probe lists.
        /// </summary>
        private enum PowerReadStrategy
        {
            Unknown,
            ToggleX,
            SystemAll,
            Toggle
        }

        private enum PowerWriteStrategy
        {
            Unknown,
            ToggleX,
            Toggle
        }
    }
}
