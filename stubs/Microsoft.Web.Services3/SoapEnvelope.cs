// Stand-in for WSE 3.0's SoapEnvelope (see WebServicesClientProtocol.cs): a SOAP 1.1 or 1.2 message
// as an XmlDocument, with its Envelope element and a Header that is made when first asked for.
using System.Xml;

namespace Microsoft.Web.Services3.Messaging
{
    public class SoapEnvelope : XmlDocument
    {
        public XmlElement Envelope
        {
            get { return DocumentElement; }
        }

        public XmlElement Header
        {
            get
            {
                XmlElement header = FindHeader();
                if (header == null && Envelope != null)
                {
                    header = CreateElement(Envelope.Prefix, "Header", Envelope.NamespaceURI);
                    Envelope.PrependChild(header);
                }
                return header;
            }
        }

        internal XmlElement FindHeader()
        {
            if (Envelope == null)
            {
                return null;
            }
            foreach (XmlNode node in Envelope.ChildNodes)
            {
                if (node.NodeType == XmlNodeType.Element && node.LocalName == "Header" && node.NamespaceURI == Envelope.NamespaceURI)
                {
                    return (XmlElement)node;
                }
            }
            return null;
        }
    }
}
