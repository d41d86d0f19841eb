// Stand-in for WSE 3.0's WS-Addressing headers (see WebServicesClientProtocol.cs): a request sent under a
// policy carries wsa:Action, wsa:MessageID, wsa:ReplyTo and wsa:To in the WS-Addressing namespace of
// August 2004, declared on the Envelope, before the policy's filters run (the callers' AddressingFilter
// looks for that declaration and removes wsa:ReplyTo).
using System;
using System.Xml;
using Microsoft.Web.Services3.Messaging;

namespace Microsoft.Web.Services3.Addressing
{
    public static class AddressingHeaders
    {
        public const string Namespace = "http://schemas.xmlsoap.org/ws/2004/08/addressing";

        public static void Write(SoapEnvelope envelope, string action, string to)
        {
            envelope.Envelope.SetAttribute("xmlns:wsa", Namespace);
            XmlElement header = envelope.Header;
            header.AppendChild(envelope.CreateElement("wsa", "Action", Namespace)).InnerText = action;
            header.AppendChild(envelope.CreateElement("wsa", "MessageID", Namespace)).InnerText = "urn:uuid:" + Guid.NewGuid().ToString();
            XmlElement replyto = (XmlElement)header.AppendChild(envelope.CreateElement("wsa", "ReplyTo", Namespace));
            replyto.AppendChild(envelope.CreateElement("wsa", "Address", Namespace)).InnerText = Namespace + "/role/anonymous";
            header.AppendChild(envelope.CreateElement("wsa", "To", Namespace)).InnerText = to;
        }
    }
}
