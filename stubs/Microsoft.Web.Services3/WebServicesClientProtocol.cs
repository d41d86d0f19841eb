// Stand-in for Microsoft.Web.Services3 (WSE 3.0), which no package registry serves. Built on
// System.Web.Services, it holds only the members the ONVIF clients call: a SOAP client protocol whose
// policy filters run on every outgoing message (WS-Addressing headers, custom headers, and a
// WS-Security UsernameToken with plain or digest password, after the OASIS UsernameToken profile) and
// on every response, whose SOAP Header is consumed before the proxy reads the Body.
using System;
using System.IO;
using System.Text;
using System.Web.Services.Protocols;
using System.Xml;
using Microsoft.Web.Services3.Addressing;
using Microsoft.Web.Services3.Design;
using Microsoft.Web.Services3.Messaging;

namespace Microsoft.Web.Services3
{
    public enum SoapFilterResult
    {
        Continue
    }

    // One step of the policy pipeline, run on the whole envelope of a message.
    public abstract class SoapFilter
    {
        public abstract SoapFilterResult ProcessMessage(SoapEnvelope envelope);
    }

    public class WebServicesClientProtocol : SoapHttpClientProtocol
    {
        private Policy policy;

        public void SetPolicy(Policy policy)
        {
            this.policy = policy;
        }

        // With a policy the request is serialised into a buffer; once its Envelope is closed the
        // buffer becomes a SoapEnvelope, gets the addressing headers and passes each assertion's
        // client output filter, then goes to the request stream.
        protected override XmlWriter GetWriterForMessage(SoapClientMessage message, int bufferSize)
        {
            if (policy == null)
            {
                return base.GetWriterForMessage(message, bufferSize);
            }
            return new EnvelopeWriter(this, message);
        }

        private void SendEnvelope(SoapClientMessage message, MemoryStream buffer)
        {
            SoapEnvelope envelope = new SoapEnvelope();
            buffer.Position = 0;
            envelope.Load(buffer);
            AddressingHeaders.Write(envelope, message.Action, message.Url);
            foreach (PolicyAssertion assertion in policy.Assertions)
            {
                SoapFilter filter = assertion.CreateClientOutputFilter(new FilterCreationContext());
                if (filter != null)
                {
                    filter.ProcessMessage(envelope);
                }
            }
            XmlWriter writer = XmlWriter.Create(message.Stream, new XmlWriterSettings { Encoding = new UTF8Encoding(false), CloseOutput = false });
            envelope.Save(writer);
            writer.Flush();
        }

        // The response passes each assertion's client input filter; its Header is then dropped, as no
        // proxy reads one and a header a device marks mustUnderstand would otherwise fail the call.
        protected override XmlReader GetReaderForMessage(SoapClientMessage message, int bufferSize)
        {
            SoapEnvelope envelope = new SoapEnvelope();
            using (XmlReader reader = XmlReader.Create(message.Stream, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null, CloseInput = false }))
            {
                envelope.Load(reader);
            }
            if (policy != null)
            {
                foreach (PolicyAssertion assertion in policy.Assertions)
                {
                    SoapFilter filter = assertion.CreateClientInputFilter(new FilterCreationContext());
                    if (filter != null)
                    {
                        filter.ProcessMessage(envelope);
                    }
                }
            }
            XmlElement header = envelope.FindHeader();
            if (header != null)
            {
                header.ParentNode.RemoveChild(header);
            }
            XmlTextReader result = new XmlTextReader(new StringReader(envelope.OuterXml));
            result.DtdProcessing = DtdProcessing.Prohibit;
            result.XmlResolver = null;
            return result;
        }

        // Buffers what the proxy serialises and hands it on when the root element closes.
        private sealed class EnvelopeWriter : XmlTextWriter
        {
            private readonly WebServicesClientProtocol protocol;
            private readonly SoapClientMessage message;
            private readonly MemoryStream buffer;
            private int depth;
            private bool closed;

            public EnvelopeWriter(WebServicesClientProtocol protocol, SoapClientMessage message) : this(protocol, message, new MemoryStream())
            {
            }

            private EnvelopeWriter(WebServicesClientProtocol protocol, SoapClientMessage message, MemoryStream buffer) : base(buffer, new UTF8Encoding(false))
            {
                this.protocol = protocol;
                this.message = message;
                this.buffer = buffer;
            }

            public override void WriteStartElement(string prefix, string localName, string ns)
            {
                base.WriteStartElement(prefix, localName, ns);
                depth++;
            }

            public override void WriteEndElement()
            {
                base.WriteEndElement();
                Ended();
            }

            public override void WriteFullEndElement()
            {
                base.WriteFullEndElement();
                Ended();
            }

            private void Ended()
            {
                depth--;
                closed = depth == 0;
            }

            public override void Flush()
            {
                base.Flush();
                if (closed)
                {
                    closed = false;
                    protocol.SendEnvelope(message, buffer);
                }
            }
        }
    }
}
