/*
 * Drives the OnvifDevice.DeviceBinding SOAP client against an in-process HTTP listener on the
 * loopback address. The listener parses each request, records it and replies with a fixed SOAP 1.2
 * envelope picked by the first element inside the Body. Each test points a binding at that
 * listener, attaches a WS-Addressing policy and a UsernameToken through Authenticate, makes one or
 * more calls, and checks both the parsed result and the recorded request XML. The cases cover
 * digest and plain-text tokens, an extra reference-parameter header, asynchronous completion, a
 * SOAP fault surfacing as SoapException and a client timeout.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Web.Services.Protocols;
using System.Xml;
using belnotec;
using Microsoft.Web.Services3.Design;
using Microsoft.Web.Services3.Security.Tokens;
using Xunit;

public class OnvifTests
{
    private const string Env = "http://www.w3.org/2003/05/soap-envelope";
    private const string Tds = "http://www.onvif.org/ver10/device/wsdl";
    private const string Tt = "http://www.onvif.org/ver10/schema";
    private const string Wsse = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd";
    private const string Wsu = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd";
    private const string Profile = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0";

    // A device service on 127.0.0.1 answering each SOAP 1.2 request with a fixed envelope chosen by the
    // request's Body element; it keeps the requests it got.
    private sealed class Device : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        /// <summary>
        /// Maps the local name of the request's first Body child, such as GetCapabilities, to the
        /// full reply text.
        /// </summary>
        private readonly Func<string, string> answer;
        /// <summary>
        /// HTTP status sent with every reply, so a fault envelope can travel as a 400 response.
        /// </summary>
        private readonly int status;
        /// <summary>
        /// Milliseconds slept before answering each request, which lets a short client timeout fire
        /// first.
        /// </summary>
        private readonly int delay;
        /// <summary>
        /// Written by the serving thread under a lock; a request is added before its reply is
        /// written, so once a call returns its request is already here.
        /// </summary>
        public readonly List<XmlDocument> Requests = new List<XmlDocument>();
        public readonly string Url;

        public Device(Func<string, string> answer, int status = 200, int delay = 0)
        {
            this.answer = answer;
            this.status = status;
            this.delay = delay;
            // Binding to port 0 lets the OS pick a free port; the probe is stopped at once so
            // HttpListener can claim that port.
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            // The prefix covers every path on the port, so the /onvif/device_service path in Url
            // is served too.
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Url = "http://127.0.0.1:" + port + "/onvif/device_service";
            // A background thread, so a GetContext still blocked at the end does not keep the test
            // process alive.
            new Thread(Serve) { IsBackground = true }.Start();
        }

        private void Serve()
        {
            while (true)
            {
                HttpListenerContext context;
                // GetContext throws once Dispose closes the listener, and that ends the serving
                // loop.
                try { context = listener.GetContext(); } catch { return; }
                try
                {
                    XmlDocument request = new XmlDocument();
                    request.Load(context.Request.InputStream);
                    lock (Requests) Requests.Add(request);
                    // The Body is looked up in the SOAP 1.2 namespace; its first child's local
                    // name selects the reply.
                    XmlNode body = request.GetElementsByTagName("Body", Env)[0];
                    // The sleep comes after the request is recorded, so even a request the client
                    // gave up on appears in Requests.
                    Thread.Sleep(delay);
                    byte[] data = Encoding.UTF8.GetBytes(answer(body.FirstChild.LocalName));
                    context.Response.StatusCode = status;
                    context.Response.ContentType = "application/soap+xml; charset=utf-8";
                    context.Response.ContentLength64 = data.Length;
                    context.Response.OutputStream.Write(data, 0, data.Length);
                    context.Response.Close();
                }
                catch
                {
                }
            }
        }

        public void Dispose()
        {
            // Closing the listener makes the pending GetContext throw, which stops the serving
            // thread.
            listener.Close();
        }
    }

    /// <summary>
    /// Declares the env, tds, tt and wsa prefixes on the envelope, so body fragments may use them
    /// undeclared; the mustUnderstand Action header means the client has to accept that header to
    /// read any reply.
    /// </summary>
    private static string Envelope(string body)
    {
        // devices often mark their addressing headers mustUnderstand
        return "<env:Envelope xmlns:env=\"" + Env + "\" xmlns:tds=\"" + Tds + "\" xmlns:tt=\"" + Tt + "\" xmlns:wsa=\"http://www.w3.org/2005/08/addressing\">" +
               "<env:Header><wsa:Action env:mustUnderstand=\"true\">" + Tds + "/Response</wsa:Action></env:Header>" +
               "<env:Body>" + body + "</env:Body></env:Envelope>";
    }

    /// <summary>
    /// Replies for the three operations the tests call; any other operation gets a Receiver fault,
    /// sent with whatever status the device was built with.
    /// </summary>
    private static string Answer(string operation)
    {
        switch (operation)
        {
            case "GetDeviceInformation":
                return Envelope("<tds:GetDeviceInformationResponse><tds:Manufacturer>Acme</tds:Manufacturer><tds:Model>Dome 2</tds:Model>" +
                                "<tds:FirmwareVersion>1.4.2</tds:FirmwareVersion><tds:SerialNumber>SN0042</tds:SerialNumber>" +
                                "<tds:HardwareId>HW7</tds:HardwareId></tds:GetDeviceInformationResponse>");
            case "GetCapabilities":
                return Envelope("<tds:GetCapabilitiesResponse><tds:Capabilities>" +
                                "<tt:Device><tt:XAddr>http://127.0.0.1/onvif/device_service</tt:XAddr>" +
                                "<tt:System><tt:SupportedVersions><tt:Major>2</tt:Major><tt:Minor>60</tt:Minor></tt:SupportedVersions></tt:System>" +
                                "<tt:IO><tt:InputConnectors>2</tt:InputConnectors><tt:RelayOutputs>1</tt:RelayOutputs></tt:IO></tt:Device>" +
                                "<tt:Media><tt:XAddr>http://127.0.0.1:8080/onvif/media_service</tt:XAddr></tt:Media>" +
                                "</tds:Capabilities></tds:GetCapabilitiesResponse>");
            // The relay token is an attribute of RelayOutputs, read back as DeviceEntity.token in
            // the async test.
            case "GetRelayOutputs":
                return Envelope("<tds:GetRelayOutputsResponse><tds:RelayOutputs token=\"relay1\"><tt:Properties><tt:Mode>Bistable</tt:Mode>" +
                                "<tt:DelayTime>PT1S</tt:DelayTime><tt:IdleState>open</tt:IdleState></tt:Properties></tds:RelayOutputs></tds:GetRelayOutputsResponse>");
        }
        return Envelope("<env:Fault><env:Code><env:Value>env:Receiver</env:Value></env:Code><env:Reason><env:Text xml:lang=\"en\">unknown</env:Text></env:Reason></env:Fault>");
    }

    private static OnvifDevice.DeviceBinding Binding(Device device)
    {
        // The callback returns true for every server certificate check.
        OnvifDevice.DeviceBinding binding = new OnvifDevice.DeviceBinding(0, (id, certificate, chain, errors) => true);
        binding.Url = device.Url;
        binding.Proxy = null;
        // Ten seconds by default; SlowDeviceTimesOut lowers it to 500 ms on its own binding.
        binding.Timeout = 10000;
        return binding;
    }

    // As the parsers and the detector authenticate a binding: addressing, then the UsernameToken.
    private static void Authenticate(OnvifDevice.DeviceBinding binding, string username, string password, PasswordOption option, Policy policy)
    {
        // Callers add their AddressingAssertion first; the security assertion is appended after
        // it.
        policy.Assertions.Add(new SecurityAssertion(new UsernameToken(username, password, option)));
        // The same user and password also go out as HTTP credentials, next to the token in the
        // SOAP header.
        binding.Credentials = new NetworkCredential(username, password);
        binding.SetPolicy(policy);
    }

    /// <summary>
    /// Prefixes for XPath queries on recorded requests. The wsa prefix here is the 2004/08
    /// addressing namespace, not the 2005/08 one used in the replies, so the Action and ReplyTo
    /// queries look for headers the client writes in that namespace.
    /// </summary>
    private static XmlNamespaceManager Names(XmlDocument request)
    {
        XmlNamespaceManager names = new XmlNamespaceManager(request.NameTable);
        names.AddNamespace("env", Env);
        names.AddNamespace("wsse", Wsse);
        names.AddNamespace("wsu", Wsu);
        names.AddNamespace("tds", Tds);
        names.AddNamespace("wsa", "http://schemas.xmlsoap.org/ws/2004/08/addressing");
        return names;
    }

    /// <summary>
    /// Makes two calls with a hashed token, then recomputes the digest from the second request to
    /// check it follows the UsernameToken profile.
    /// </summary>
    [Fact]
    public void DeviceInformationAndCapabilitiesWithDigestToken()
    {
        using (Device device = new Device(Answer))
        using (OnvifDevice.DeviceBinding binding = Binding(device))
        {
            Policy policy = new Policy();
            policy.Assertions.Add(new AddressingAssertion());
            Authenticate(binding, "admin", "s3cret", PasswordOption.SendHashed, policy);

            string model, firmware, serial, hardware;
            Assert.Equal("Acme", binding.GetDeviceInformation(out model, out firmware, out serial, out hardware));
            Assert.Equal("Dome 2", model);
            Assert.Equal("SN0042", serial);
            // A one-element array holding the enum's default value; the request check below
            // expects it to serialize as Category All.
            OnvifDevice.Capabilities capabilities = binding.GetCapabilities(new OnvifDevice.CapabilityCategory[1]);
            Assert.Equal("http://127.0.0.1:8080/onvif/media_service", capabilities.Media.XAddr);
            Assert.Equal(1, capabilities.Device.IO.RelayOutputs);
            Assert.Equal(60, capabilities.Device.System.SupportedVersions[0].Minor);

            // One request per call: index 0 is GetDeviceInformation, index 1 is GetCapabilities.
            Assert.Equal(2, device.Requests.Count);
            XmlDocument request = device.Requests[1];
            XmlNamespaceManager names = Names(request);
            Assert.Equal("All", request.SelectSingleNode("//env:Body/tds:GetCapabilities/tds:Category", names).InnerText);
            XmlElement security = (XmlElement)request.SelectSingleNode("/env:Envelope/env:Header/wsse:Security", names);
            Assert.False(security.HasAttribute("mustUnderstand", Env));
            Assert.Equal("admin", security.SelectSingleNode("wsse:UsernameToken/wsse:Username", names).InnerText);
            XmlElement password = (XmlElement)security.SelectSingleNode("wsse:UsernameToken/wsse:Password", names);
            Assert.Equal(Profile + "#PasswordDigest", password.GetAttribute("Type"));
            byte[] nonce = Convert.FromBase64String(security.SelectSingleNode("wsse:UsernameToken/wsse:Nonce", names).InnerText);
            string created = security.SelectSingleNode("wsse:UsernameToken/wsu:Created", names).InnerText;
            // Created must parse as a UTC time within the last minute of the test's clock.
            Assert.InRange(DateTime.UtcNow - XmlConvert.ToDateTime(created, XmlDateTimeSerializationMode.Utc), TimeSpan.Zero, TimeSpan.FromMinutes(1));
            // PasswordDigest is Base64(SHA-1(nonce bytes + Created text + password)); the nonce
            // enters as its decoded bytes, not as its Base64 text.
            byte[] text = Encoding.UTF8.GetBytes(created + "s3cret");
            byte[] input = new byte[nonce.Length + text.Length];
            nonce.CopyTo(input, 0);
            text.CopyTo(input, nonce.Length);
            using (SHA1 sha1 = SHA1.Create())
            {
                Assert.Equal(Convert.ToBase64String(sha1.ComputeHash(input)), password.InnerText);
            }
            // each message gets its own nonce
            Assert.NotEqual(nonce, Convert.FromBase64String(device.Requests[0].SelectSingleNode("//wsse:Nonce", Names(device.Requests[0])).InnerText));
            // the addressing filter drops wsa:ReplyTo and keeps the action
            Assert.Null(request.SelectSingleNode("/env:Envelope/env:Header/wsa:ReplyTo", names));
            // The Action header is the device service namespace followed by the operation name.
            Assert.Equal(Tds + "/GetCapabilities", request.SelectSingleNode("/env:Envelope/env:Header/wsa:Action", names).InnerText);
        }
    }

    /// <summary>
    /// Sends a plain-text token together with an extra reference-parameter header and checks both
    /// in the recorded request.
    /// </summary>
    [Fact]
    public void PlainTextTokenAndSubscriptionHeaders()
    {
        // set up as the event parser sets up its pull-point client: addressing, reference parameters, token
        XmlDocument parameters = new XmlDocument();
        // Stands for a reference parameter returned with a subscription; HeaderAssertion is given
        // it so it is copied into the request header.
        parameters.LoadXml("<dom0:SubscriptionId xmlns:dom0=\"http://www.example.org/subscription\">7</dom0:SubscriptionId>");
        using (Device device = new Device(Answer))
        using (OnvifDevice.DeviceBinding binding = Binding(device))
        {
            Policy policy = new Policy(new PolicyAssertion[] { });
            policy.Assertions.Add(new AddressingAssertion());
            policy.Assertions.Add(new HeaderAssertion(new XmlElement[] { parameters.DocumentElement }));
            Authenticate(binding, "operator", "pa ss", PasswordOption.SendPlainText, policy);

            string model, firmware, serial, hardware;
            Assert.Equal("Acme", binding.GetDeviceInformation(out model, out firmware, out serial, out hardware));

            XmlDocument request = device.Requests[0];
            XmlNamespaceManager names = Names(request);
            names.AddNamespace("s", "http://www.example.org/subscription");
            Assert.Equal("7", request.SelectSingleNode("/env:Envelope/env:Header/s:SubscriptionId", names).InnerText);
            XmlElement password = (XmlElement)request.SelectSingleNode("//wsse:Security/wsse:UsernameToken/wsse:Password", names);
            Assert.Equal(Profile + "#PasswordText", password.GetAttribute("Type"));
            // The password is sent exactly as given, space included.
            Assert.Equal("pa ss", password.InnerText);
            // A plain-text token carries no Nonce, unlike the hashed one.
            Assert.Null(request.SelectSingleNode("//wsse:Nonce", names));
        }
    }

    [Fact]
    public void RelayOutputsAsyncReportsTokens()
    {
        // the I/O parser polls the relay outputs asynchronously and keeps their tokens
        using (Device device = new Device(Answer))
        using (OnvifDevice.DeviceBinding binding = Binding(device))
        {
            Policy policy = new Policy(new PolicyAssertion[] { });
            policy.Assertions.Add(new AddressingAssertion());
            Authenticate(binding, "admin", "s3cret", PasswordOption.SendHashed, policy);
            OnvifDevice.GetRelayOutputsCompletedEventArgs result = null;
            ManualResetEvent done = new ManualResetEvent(false);
            // The handler is attached before the call starts, so a fast completion cannot be
            // missed; the event set in it lets the test thread wait for the result.
            binding.GetRelayOutputsCompleted += (sender, e) => { result = e; done.Set(); };
            binding.GetRelayOutputsAsync();
            // A false result here would mean the completed event never fired within the binding's
            // ten-second timeout.
            Assert.True(done.WaitOne(10000));
            Assert.Null(result.Error);
            // The first element of the result array is cast to DeviceEntity to read its token
            // attribute.
            Assert.Equal("relay1", ((OnvifDevice.DeviceEntity)result.Result[0]).token);
            // The asynchronous path sends the hashed token too, Nonce included.
            Assert.NotNull(device.Requests[0].SelectSingleNode("//wsse:Security/wsse:UsernameToken/wsse:Nonce", Names(device.Requests[0])));
        }
    }

    [Fact]
    public void SoapFaultBecomesException()
    {
        // a device refusing the digest (HTTP 400, env:Sender / ter:NotAuthorized) fails the call, so the
        // detector can retry with the plain-text password
        string fault = Envelope("<env:Fault><env:Code><env:Value>env:Sender</env:Value><env:Subcode><env:Value xmlns:ter=\"http://www.onvif.org/ver10/error\">ter:NotAuthorized</env:Value></env:Subcode></env:Code>" +
                                "<env:Reason><env:Text xml:lang=\"en\">Sender not authorized</env:Text></env:Reason></env:Fault>");
        // Every operation gets the same fault envelope with HTTP status 400.
        using (Device device = new Device(operation => fault, 400))
        using (OnvifDevice.DeviceBinding binding = Binding(device))
        {
            Policy policy = new Policy();
            policy.Assertions.Add(new AddressingAssertion());
            Authenticate(binding, "admin", "wrong", PasswordOption.SendHashed, policy);
            string model, firmware, serial, hardware;
            SoapException ex = Assert.Throws<SoapException>(() => binding.GetDeviceInformation(out model, out firmware, out serial, out hardware));
            // The check matches the lower-case part of the fault's Reason text, Sender not
            // authorized.
            Assert.Contains("not authorized", ex.Message);
        }
    }

    [Fact]
    public void SlowDeviceTimesOut()
    {
        // The device sleeps 3000 ms before each reply and answers with status 200.
        using (Device device = new Device(Answer, 200, 3000))
        using (OnvifDevice.DeviceBinding binding = Binding(device))
        {
            // 500 ms is far below the 3000 ms delay; no policy is set, since the call fails before
            // any reply arrives.
            binding.Timeout = 500;
            string model, firmware, serial, hardware;
            WebException ex = Assert.Throws<WebException>(() => binding.GetDeviceInformation(out model, out firmware, out serial, out hardware));
            // The Timeout status tells this failure apart from a refused connection or a protocol
            // error.
            Assert.Equal(WebExceptionStatus.Timeout, ex.Status);
        }
    }
}
