/*
 * Turns a stream of bytes from a TCP or UDP socket into text transactions. Bytes are decoded with
 * the configured encoding, and the text is split into transactions by a start and an end
 * separator. Each transaction raises a start event, one line event per non-blank line and a stop
 * event. TextDataConnector does the parsing, and its network subclasses only feed it received
 * bytes. The TCP connector reconnects after any failure, and the UDP connector retries a failed
 * bind; both wait 30 seconds before trying again.
 */
using System;
using System.Text;
using System.Timers;
using System.Threading;
using System.Net;
using System.Net.Sockets;
using Microsoft.VisualBasic;
using solrenor;

namespace seltanex
{
    /// <summary>
    /// Settings the parser reads on every call: the encoding for the incoming bytes and the two
    /// separators, which are matched ordinally, so case and culture are ignored.
    /// </summary>
    public class TransactionSettings
    {
        public Encoding transactencoding;
        /// <summary>
        /// If this is empty, a transaction starts at once, because an ordinal IndexOf of an empty
        /// string returns the position it starts from.
        /// </summary>
        public string transactstart;
        /// <summary>
        /// If this is empty, a transaction ends only where the next start separator appears.
        /// </summary>
        public string transactend;
    };

    /// <summary>
    /// Keeps unconsumed text between calls so that a separator or line split across two reads is
    /// still found. All three events run on the thread that called handleincomingdata.
    /// </summary>
    abstract public class TextDataConnector
    {
        public delegate void TransactionStartEventHandler(short deviceid);
        public event TransactionStartEventHandler TransactionStart;

        public delegate void TransactionStopEventHandler(short deviceid);
        public event TransactionStopEventHandler TransactionStop;

        /// <summary>
        /// offset is the 1-based number of the line within the current transaction.
        /// </summary>
        public delegate void TransactionLineEventHandler(short deviceid, int offset, string text);
        public event TransactionLineEventHandler TransactionLine;

        const int MAXLINECOUNT = 1000;
        const int MAXSEPARATORSIZE = 50;
        const int MAXLINESIZE = 500;

        short maindeviceid;
        TransactionSettings mainsettings;
        /// <summary>
        /// Created on first use and kept, so a multibyte character split across two reads is
        /// decoded once the rest of its bytes arrive.
        /// </summary>
        Decoder transactdecoder;

        /// <summary>
        /// Text received but not yet consumed: a partial line, or a tail that may hold the start of
        /// a separator.
        /// </summary>
        string transactiontext;
        bool transactionstatus;
        /// <summary>
        /// Number the next emitted line gets; reset to 1 at each transaction start.
        /// </summary>
        int transactionoffset;

        public TextDataConnector(short deviceid, TransactionSettings settings)
        {
            this.transactiontext = "";

            this.maindeviceid = deviceid;
            this.mainsettings = settings;
        }

        /// <summary>
        /// Decodes count bytes, appends them to the pending text, then walks it with offset as a
        /// cursor. Each pass either opens a transaction or closes it and emits its lines. The loop
        /// ends when all text is consumed or only a partial line or an unmatched tail remains.
        /// </summary>
        protected void handleincomingdata(byte[] data, int count)
        {
            int start, offset = 0, linecount;

            if (transactdecoder == null)
            {
                transactdecoder = mainsettings.transactencoding.GetDecoder();
            }
            char[] chars = new char[transactdecoder.GetCharCount(data, 0, count)];
            string msg = new string(chars, 0, transactdecoder.GetChars(data, 0, count, chars, 0));
            transactiontext += msg;

            int transactiontextlength = transactiontext.Length;

            do
            {
                if (!transactionstatus)
                {
                    // Text before a start separator lies outside any transaction and is skipped.
                    start = transactiontext.IndexOf(mainsettings.transactstart, offset, StringComparison.Ordinal);
                    if (start == -1)
                    {
                        break;
                    }
                    transactionstatus = true;
                    transactionoffset = 1;
                    TransactionStart?.Invoke(maindeviceid);
                    offset = start + mainsettings.transactstart.Length;
                }
                else
                {
                    if (mainsettings.transactend != "")
                    {
                        start = transactiontext.IndexOf(mainsettings.transactend, offset, StringComparison.Ordinal);
                        // Accept the end separator only if no start separator comes before it.
                        // Otherwise the start separator closes this transaction first, and the end
                        // belongs to the next one.
                        if (start > -1 && (mainsettings.transactstart == "" || transactiontext.IndexOf(mainsettings.transactstart, offset, start - offset, StringComparison.Ordinal) == -1))
                        {
                            msg = transactiontext.Substring(offset, start - offset);
                            linecount = parsetransactionlines(msg, true);
                            transactionstatus = false;
                            TransactionStop?.Invoke(maindeviceid);
                            // continue jumps to the while test, so a transaction that ends exactly
                            // at the end of the text stops the loop.
                            offset = start + mainsettings.transactend.Length;
                            continue;
                        }
                    }

                    start = transactiontext.IndexOf(mainsettings.transactstart, offset, StringComparison.Ordinal);
                    // A new start separator closes the open transaction without an end separator.
                    // offset stays on the separator so the next pass opens the following
                    // transaction.
                    if (start > -1 && mainsettings.transactstart != "")
                    {
                        msg = transactiontext.Substring(offset, start - offset);
                        linecount = parsetransactionlines(msg, true);
                        transactionstatus = false;
                        TransactionStop?.Invoke(maindeviceid);
                        offset = start;
                    }
                    else
                    {
                        // No separator yet: emit only complete lines and keep the unterminated
                        // rest. For example, "ab\ncd" consumes 3 characters, emits "ab" and keeps
                        // "cd".
                        msg = transactiontext.Substring(offset);
                        linecount = parsetransactionlines(msg, false);
                        offset += linecount;
                        break;
                    }
                }
            } while (offset != transactiontextlength);

            if (offset > 0)
            {
                transactiontext = transactiontext.Substring(offset);
            }

            // Outside a transaction only a possible partial separator matters, so just the last 50
            // characters are kept.
            if (!transactionstatus && transactiontext.Length > MAXSEPARATORSIZE)
            {
                transactiontext = transactiontext.Substring(transactiontext.Length - MAXSEPARATORSIZE);
            }

            // 550 is MAXLINESIZE plus MAXSEPARATORSIZE. An unterminated line longer than that is
            // cut down to its last 50 characters.
            if (transactionstatus && transactiontext.Length > 550)
            {
                transactiontext = transactiontext.Substring(transactiontext.Length - MAXSEPARATORSIZE);
            }

        }

        /// <summary>
        /// Emits the non-blank lines of text and returns how many characters were consumed. With
        /// includelast false, the part after the last line break is not emitted and not counted. It
        /// returns 0 when there is no line break at all.
        /// </summary>
        private int parsetransactionlines(string text, bool includelast)
        {
            // The text is split on \n in the result of StringHelper.SafeReplace, which is called
            // with \r and \n.
            var csafereplace = StringHelper.SafeReplace(text, "\r", "\n", false, false);

            int end;
            if (includelast == false)
            {
                end = csafereplace.LastIndexOf("\n");
                if (end == -1)
                {
                    return 0;
                }
            }
            else
            {
                // The whole text counts as consumed, so the method returns text.Length.
                end = text.Length - 1;
            }

            string[] lines = csafereplace.Split('\n');

            // Index of the last element. When includelast is false, the step below drops that
            // element, which is the partial line after the last break.
            int upperbound = Information.UBound(lines, 1);
            if (includelast == false)
            {
                upperbound -= 1;
            }

            // only non-empty lines belong to the transaction
            for (int i = 0; i <= upperbound; i++)
            {

                if (lines[i].Trim() != "")
                {
                    TransactionLine?.Invoke(maindeviceid, transactionoffset, lines[i]);

                    transactionoffset++;

                    // After the line numbered 1000, a stop and a new start are raised and
                    // numbering starts again at 1, so one event sequence never holds more than
                    // 1000 lines.
                    if (transactionoffset > MAXLINECOUNT)
                    {
                        TransactionStop?.Invoke(maindeviceid);
                        TransactionStart?.Invoke(maindeviceid);
                        transactionoffset = 1;
                    }
                }
            }

            return end + 1;
        }

    };

    /// <summary>
    /// Holds the host name and port that Open was given; the subclasses use them to connect or bind
    /// and to retry.
    /// </summary>
    abstract public class NetworkDataConnector : TextDataConnector
    {
        /// <summary>
        /// Size of the receive buffer. Each read passes at most this many bytes to
        /// handleincomingdata.
        /// </summary>
        protected const int DATASIZE = 1024;
        /// <summary>
        /// Milliseconds used for the keepalive period and as the delay before a reconnect or
        /// rebind.
        /// </summary>
        protected const int RECONNECTINTERVAL = 30000;

        protected string networkname;
        protected int networkport;

        public NetworkDataConnector(short deviceid, TransactionSettings settings) :
            base(deviceid, settings)
        {
        }

        virtual public void Open(string name, int port)
        {
            this.networkname = name;
            this.networkport = port;
        }

        virtual public void Close()
        {
        }

    };

    /// <summary>
    /// Connects asynchronously and reads until the connection fails. It then closes the socket,
    /// waits 30 seconds and connects again with a new socket.
    /// </summary>
    public class TCPDataConnector : NetworkDataConnector
    {
        Socket tcpsocket;

        byte[] data;
        System.Threading.Timer keepalivetimer;
        System.Threading.Timer reconnecttimer;
        /// <summary>
        /// Starts signalled and is used as a lock: WaitOne takes it and Set gives it back. It makes
        /// Close and the reconnect callbacks take turns over reconnecttimer and the socket swap.
        /// </summary>
        AutoResetEvent reconnecthandle;

        public TCPDataConnector(short deviceid, TransactionSettings settings) :
            base(deviceid, settings)
        {
            this.data = new byte[DATASIZE];
            this.reconnecthandle = new AutoResetEvent(true);

            // Both timers are created stopped (-1 means no due time) and are only started by Open
            // or schedulereconnect.
            keepalivetimer = new System.Threading.Timer(new TimerCallback(keepalivetimercallback), null, -1, -1);
            reconnecttimer = new System.Threading.Timer(new TimerCallback(reconnectcallback), null, -1, -1);
        }

        override public void Open(string name, int port)
        {
            base.Open(name, port);

            tcpsocket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);

            // The connect runs on the thread pool, so Open returns before DNS lookup or connecting
            // is done.
            ThreadPool.QueueUserWorkItem(new WaitCallback(opencore));

            // Sends one zero byte every 30 seconds. Its errors are ignored; failures on the socket
            // are handled where the reads are.
            keepalivetimer.Change(RECONNECTINTERVAL, RECONNECTINTERVAL);
        }

        override public void Close()
        {
            keepalivetimer.Change(-1, -1);
            keepalivetimer.Dispose();

            // Once reconnecttimer is null under the lock, a reconnect callback that runs later
            // returns without creating a new socket.
            reconnecthandle.WaitOne();
            reconnecttimer.Change(-1, -1);
            reconnecttimer.Dispose();
            reconnecttimer = null;
            reconnecthandle.Set();

            closecore();
        }

        private void opencore(object status)
        {
            IPAddress ip;

            // A literal address is connected to directly. Any other name is resolved through an
            // asynchronous DNS lookup.
            if (IPAddress.TryParse(networkname, out ip))
            {
                this.connectcore(ip);
            }
            else
            {
                try
                {
                    Dns.BeginGetHostEntry(networkname, new AsyncCallback(dnsrequestcallback), null);
                }
                catch (Exception ex)
                {
                    schedulereconnect();
                }
            }
        }

        /// <summary>
        /// Shutdown can throw when the socket never connected, so its error is ignored and the
        /// socket is still closed.
        /// </summary>
        private void closecore()
        {
            if (tcpsocket == null) return;
            try
            {
                tcpsocket.Shutdown(SocketShutdown.Both);
            }
            catch (Exception ex)
            {

            }

            tcpsocket.Close();
        }

        private void dnsrequestcallback(IAsyncResult ar)
        {
            IPHostEntry host;
            try
            {
                host = Dns.EndGetHostEntry(ar);
            }
            catch (Exception ex)
            {
                schedulereconnect();
                return;
            }

            if ((host.AddressList != null) && (host.AddressList.Length > 0))
            {
                // Only the first IPv4 address is tried, because the socket was created for
                // InterNetwork. If the lookup returns no IPv4 address, a reconnect is scheduled.
                foreach (IPAddress address in host.AddressList)
                {
                    if (address.AddressFamily == AddressFamily.InterNetwork)
                    {
                        this.connectcore(address);
                        return;
                    }
                }
                schedulereconnect();
            }
        }

        private void connectcore(IPAddress address)
        {
            try
            {
                tcpsocket.BeginConnect(new IPEndPoint(address, networkport), new AsyncCallback(connectcallback), null);
            }
            catch (Exception ex)
            {
                schedulereconnect();
            }
        }

        private void connectcallback(IAsyncResult ar)
        {
            try
            {
                tcpsocket.EndConnect(ar);
            }
            catch (Exception ex)
            {
                schedulereconnect();
                return;
            }

            try
            {
                // The first read starts only after a successful connect; receivecallback then
                // starts each later read.
                tcpsocket.BeginReceive(this.data, 0, DATASIZE, SocketFlags.None, new AsyncCallback(receivecallback), null);
            }
            catch (Exception ex)
            {
                schedulereconnect();
            }
        }

        private void receivecallback(IAsyncResult ar)
        {
            int count;
            try
            {
                count = tcpsocket.EndReceive(ar);
            }
            catch (Exception ex)
            {
                count = 0;
            }

            // A read of 0 bytes means the peer closed the connection; failed reads are also set to
            // 0 above, so both lead to a reconnect.
            if (count == 0)
            {
                schedulereconnect();
                return;
            }

            handleincomingdata(data, count);

            try
            {
                tcpsocket.BeginReceive(this.data, 0, DATASIZE, SocketFlags.None, new AsyncCallback(receivecallback), null);
            }
            catch (Exception ex)
            {
                schedulereconnect();
            }
        }

        private void keepalivetimercallback(object state)
        {
            try
            {
                tcpsocket.Send(new byte[1]);
            }
            catch (Exception ex)
            {

            }
        }

        /// <summary>
        /// Restarts the one-shot timer, so several failures in a row still give one retry 30
        /// seconds after the last. After Close has nulled the timer, it does nothing.
        /// </summary>
        private void schedulereconnect()
        {
            reconnecthandle.WaitOne();
            if (reconnecttimer != null)
            {
                reconnecttimer.Change(RECONNECTINTERVAL, -1);
            }
            reconnecthandle.Set();
        }

        /// <summary>
        /// Replaces the socket under the lock, because a closed Socket cannot connect again.
        /// </summary>
        private void reconnectcallback(object state)
        {
            reconnecthandle.WaitOne();

            if (reconnecttimer == null)
            {
                reconnecthandle.Set();
                return;
            }

            closecore();

            tcpsocket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);

            // The lock is released before opencore, because opencore can fail at once and call
            // schedulereconnect. That would block forever on the event if it were still held.
            reconnecthandle.Set();

            opencore(null);
        }

    };

    /// <summary>
    /// Binds to the given port on every local address; the name passed to Open is stored but not
    /// used to bind. Every datagram received goes to the parser.
    /// </summary>
    public class UDPDataConnector : NetworkDataConnector
    {
        Socket udpsocket;

        byte[] data;
        System.Threading.Timer rebindtimer;

        public UDPDataConnector(short deviceid, TransactionSettings settings) :
            base(deviceid, settings)
        {
            this.data = new byte[DATASIZE];

            rebindtimer = new System.Threading.Timer(new TimerCallback(rebindcallback), null, -1, -1);
        }

        override public void Open(string name, int port)
        {
            base.Open(name, port);

            udpsocket = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);

            try
            {
                udpsocket.Bind(new IPEndPoint(IPAddress.Any, port));
            }
            catch (Exception ex)
            {
                // the port is taken: try again later, as a failed TCP connect does
                udpsocket.Close();
                // One-shot retry: rebindcallback calls Open again, which creates a new socket.
                rebindtimer.Change(RECONNECTINTERVAL, -1);
                return;
            }

            ThreadPool.QueueUserWorkItem(new WaitCallback(opencore));
        }

        override public void Close()
        {
            // The data array serves as the lock shared with rebindcallback. Once the timer is
            // null, no later rebind reopens the socket.
            lock (data)
            {
                rebindtimer?.Dispose();
                rebindtimer = null;
            }
            udpsocket.Close();
        }

        /// <summary>
        /// Runs on a timer thread. Open is called under the lock so that it cannot overlap with
        /// Close.
        /// </summary>
        private void rebindcallback(object state)
        {
            lock (data)
            {
                if (rebindtimer != null) Open(networkname, networkport);
            }
        }

        private void opencore(object state)
        {
            try
            {
                udpsocket.BeginReceive(this.data, 0, DATASIZE, SocketFlags.None, new AsyncCallback(receivecallback), null);
            }
            catch (Exception ex)
            {
                // should not occur
            }
        }

        private void receivecallback(IAsyncResult ar)
        {
            int length = 0;

            try
            {
                length = udpsocket.EndReceive(ar);
            }
            catch (Exception ex)
            {
                // should not occur
            }

            // A failed read leaves length at 0, so nothing is parsed, but the next read is still
            // started below.
            if (length > 0)
            {
                handleincomingdata(data, length);
            }

            try
            {
                udpsocket.BeginReceive(this.data, 0, DATASIZE, SocketFlags.None, new AsyncCallback(receivecallback), null);
            }
            catch (Exception ex)
            {
                // should not occur
            }
        }

    };
}
