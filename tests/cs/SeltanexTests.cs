/*
 * Exercises the TCP and UDP text data connectors against real loopback sockets. Each test builds a
 * connector from Settings, which gives ASCII text with START and END markers, and attaches Record
 * so the start, line and stop events become strings in a queue. It then opens the connector,
 * pushes bytes from a local socket, waits with WaitFor until enough events arrive, and compares
 * the whole sequence. Pauses between sends keep pieces in separate reads, so lines, markers and
 * multibyte characters that are cut between reads get exercised. FreeUdpPort, SendUdp and SubArray
 * are helpers for the UDP side.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using seltanex;
using Xunit;

public class SeltanexTests
{
    static TransactionSettings Settings()
    {
        // A fresh object is made on each call, so a test that changes the encoding or a marker
        // does not affect the others.
        return new TransactionSettings { transactencoding = Encoding.ASCII, transactstart = "START", transactend = "END" };
    }

    // Records the connector's events as text, in the order they are raised.
    static ConcurrentQueue<string> Record(TextDataConnector connector)
    {
        // A concurrent queue is used because events arrive while the test thread polls Count.
        var events = new ConcurrentQueue<string>();
        connector.TransactionStart += id => events.Enqueue("start " + id);
        connector.TransactionStop += id => events.Enqueue("stop " + id);
        connector.TransactionLine += (id, offset, text) => events.Enqueue("line " + id + " " + offset + " " + text);
        return events;
    }

    static void WaitFor(ConcurrentQueue<string> events, int count)
    {
        // Polls every 10 ms for up to 10 seconds and returns quietly on timeout; a shortfall then
        // shows up as a mismatch in the following Assert.Equal.
        var watch = Stopwatch.StartNew();
        while (events.Count < count && watch.ElapsedMilliseconds < 10000) Thread.Sleep(10);
    }

    [Fact]
    public void TcpConnectorSplitsStreamIntoTransactionsAcrossChunks()
    {
        // Port 0 lets the OS choose a free port, which is read back from LocalEndpoint.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;

        var connector = new TCPDataConnector(7, Settings());
        var events = Record(connector);
        connector.Open("127.0.0.1", port);
        Socket server = listener.AcceptSocket();
        // Stopping the listener after the accept closes only the listening socket; the accepted
        // server socket keeps working.
        listener.Stop();

        // a line cut between two reads is rejoined, empty lines are skipped, text outside
        // the markers is dropped and each transaction numbers its lines from 1
        server.Send(Encoding.ASCII.GetBytes("junkSTART\r\nitem 1\r\nit"));
        // The pause lets the connector take each Send as its own read, so "it" and "em 2" must be
        // rejoined into one line.
        Thread.Sleep(200);
        server.Send(Encoding.ASCII.GetBytes("em 2\r\n\r\nEND junk STA"));
        Thread.Sleep(200);
        // The previous read ended with "STA" and this one starts with "RT", so the start marker
        // itself is split; the final END has no line break after it, yet it still closes the
        // transaction.
        server.Send(Encoding.ASCII.GetBytes("RT\r\nnext\r\nEND"));
        // Seven events: two starts, three lines and two stops.
        WaitFor(events, 7);

        Assert.Equal(new[] { "start 7", "line 7 1 item 1", "line 7 2 item 2", "stop 7", "start 7", "line 7 1 next", "stop 7" }, events.ToArray());
        connector.Close();
        server.Close();
    }

    [Fact]
    public void TcpConnectorKeepsACharacterSplitBetweenReads()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        var settings = Settings();
        settings.transactencoding = Encoding.UTF8;
        var connector = new TCPDataConnector(7, settings);
        var events = Record(connector);
        connector.Open("127.0.0.1", ((IPEndPoint)listener.LocalEndpoint).Port);
        Socket server = listener.AcceptSocket();
        listener.Stop();

        // the two bytes of "é" arrive in two reads
        byte[] data = Encoding.UTF8.GetBytes("START\ncafé\nEND");
        // The split index falls just past the first byte of "é", so the first Send ends
        // mid-character and the decoder must carry that byte into the next read.
        int split = Array.IndexOf(data, (byte)0xc3) + 1;
        server.Send(data, split, SocketFlags.None);
        Thread.Sleep(200);
        server.Send(data, split, data.Length - split, SocketFlags.None);
        WaitFor(events, 3);

        Assert.Equal(new[] { "start 7", "line 7 1 café", "stop 7" }, events.ToArray());
        connector.Close();
        server.Close();
    }

    [Fact]
    public void UdpConnectorForcesSplitAfterThousandLines()
    {
        int port = FreeUdpPort();
        var connector = new UDPDataConnector(3, Settings());
        var events = Record(connector);
        connector.Open("", port);

        var text = new StringBuilder("START\n");
        // That makes 1002 lines, two more than the 1000 a transaction holds before the connector
        // closes it.
        for (int i = 1; i <= 1002; i++) text.Append("L" + i + "\n");
        text.Append("END");
        byte[] data = Encoding.ASCII.GetBytes(text.ToString());

        using (var sender = new UdpClient())
        {
            // 500-byte datagrams cut lines at arbitrary points, so lines must be rejoined across
            // reads; the 5 ms pause spaces the datagrams out.
            for (int offset = 0; offset < data.Length; offset += 500)
            {
                sender.Send(SubArray(data, offset, Math.Min(500, data.Length - offset)), Math.Min(500, data.Length - offset), new IPEndPoint(IPAddress.Loopback, port));
                Thread.Sleep(5);
            }
        }
        // The count is 1002 lines plus two starts and two stops.
        WaitFor(events, 1002 + 4);

        var expected = new List<string> { "start 3" };
        for (int i = 1; i <= 1000; i++) expected.Add("line 3 " + i + " L" + i);
        expected.Add("stop 3");
        expected.Add("start 3");
        expected.Add("line 3 1 L1001");
        expected.Add("line 3 2 L1002");
        expected.Add("stop 3");
        Assert.Equal(expected.ToArray(), events.ToArray());
        connector.Close();
    }

    static int FreeUdpPort()
    {
        // Binds port 0 to learn a free port, then releases it on dispose so the connector can bind
        // that port.
        using (var probe = new UdpClient(new IPEndPoint(IPAddress.Any, 0)))
        {
            return ((IPEndPoint)probe.Client.LocalEndPoint).Port;
        }
    }

    static void SendUdp(int port, string text)
    {
        using (var sender = new UdpClient())
        {
            // Passing text.Length as the byte count holds because ASCII uses one byte per
            // character.
            sender.Send(Encoding.ASCII.GetBytes(text), text.Length, new IPEndPoint(IPAddress.Loopback, port));
        }
    }

    [Fact]
    public void UdpConnectorClosesATransactionAtANewStartMarker()
    {
        int port = FreeUdpPort();
        var connector = new UDPDataConnector(3, Settings());
        var events = Record(connector);
        connector.Open("", port);

        // one read: an open transaction, a new start marker, then the end marker
        SendUdp(port, "START\na\nSTART\nb\nEND");
        WaitFor(events, 6);

        // The second START closes the first transaction, which has no END of its own, then opens a
        // new one numbered from 1.
        Assert.Equal(new[] { "start 3", "line 3 1 a", "stop 3", "start 3", "line 3 1 b", "stop 3" }, events.ToArray());
        connector.Close();

        // without a start marker each transaction runs up to its end marker
        port = FreeUdpPort();
        var settings = Settings();
        // With an empty start marker, a transaction opens at the first line after the previous
        // end.
        settings.transactstart = "";
        connector = new UDPDataConnector(3, settings);
        events = Record(connector);
        connector.Open("", port);
        SendUdp(port, "a\nEND\nb\n");
        WaitFor(events, 5);
        // The extra pause gives a stray stop time to appear; "b" has no END after it, so the last
        // transaction stays open and no stop is expected.
        Thread.Sleep(200);

        Assert.Equal(new[] { "start 3", "line 3 1 a", "stop 3", "start 3", "line 3 1 b" }, events.ToArray());
        connector.Close();
    }

    [Fact]
    public void UdpConnectorBindsOnceItsPortIsFreed()
    {
        // Mono shares a UDP port between its own sockets unless one turns address reuse off
        var blocker = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);
        blocker.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, false);
        blocker.Bind(new IPEndPoint(IPAddress.Any, 0));
        int port = ((IPEndPoint)blocker.LocalEndPoint).Port;
        var connector = new UDPDataConnector(3, Settings());
        var events = Record(connector);
        // The connector is opened while blocker still holds the port, so its first bind fails;
        // closing blocker afterwards frees the port for the retry.
        connector.Open("", port);
        blocker.Close();

        // the connector tries the port again after its 30 second reconnect interval
        Thread.Sleep(31000);
        SendUdp(port, "START\nx\nEND");
        WaitFor(events, 3);

        Assert.Equal(new[] { "start 3", "line 3 1 x", "stop 3" }, events.ToArray());
        connector.Close();
    }

    static byte[] SubArray(byte[] data, int offset, int count)
    {
        // A copy is needed because this UdpClient.Send overload sends from the start of its array.
        var part = new byte[count];
        Buffer.BlockCopy(data, offset, part, 0, count);
        return part;
    }
}
