// Stand-in for WSE 3.0's WS-Security message classes (see WebServicesClientProtocol.cs): the send filter
// writes a wsse:Security header holding the tokens its subclass adds; the receive filter hands the
// response's header to its subclass and consumes it. Token format: OASIS Web Services Security
// UsernameToken Profile 1.0.
using System;
using System.Collections.ObjectModel;
using System.Security.Cryptography;
using System.Text;
using System.Xml;
using Microsoft.Web.Services3.Messaging;
using Microsoft.Web.Services3.Security.Tokens;

namespace Microsoft.Web.Services3.Security
{
    public class Security
    {
        internal const string WsseNamespace = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd";
        internal const string WsuNamespace = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd";
        private const string Soap12Namespace = "http://www.w3.org/2003/05/soap-envelope";

        private readonly string actor;
        /// <summary>
        /// In this stub Tokens holds only UsernameToken objects, whereas the WSE Security.Tokens
        /// collection is a SecurityTokenCollection that can hold any kind of security token.
        /// </summary>
        private readonly Collection<UsernameToken> tokens = new Collection<UsernameToken>();

        internal Security(string actor)
        {
            this.actor = actor;
            MustUnderstand = true;
        }

        public bool MustUnderstand { get; set; }

        public Collection<UsernameToken> Tokens
        {
            get { return tokens; }
        }

        internal XmlElement GetXml(SoapEnvelope envelope)
        {
            XmlElement element = envelope.CreateElement("wsse", "Security", WsseNamespace);
            string soapns = envelope.Envelope.NamespaceURI;
            if (MustUnderstand)
            {
                element.SetAttribute("mustUnderstand", soapns, "1");
            }
            if (!string.IsNullOrEmpty(actor))
            {
                element.SetAttribute(soapns == Soap12Namespace ? "role" : "actor", soapns, actor);
            }
            foreach (UsernameToken token in tokens)
            {
                element.AppendChild(token.GetXml(envelope));
            }
            return element;
        }

        internal bool IsFor(XmlElement header)
        {
            XmlAttribute role = header.GetAttributeNode("role", header.OwnerDocument.DocumentElement.NamespaceURI)
                ?? header.GetAttributeNode("actor", header.OwnerDocument.DocumentElement.NamespaceURI);
            return (role == null ? "" : role.Value) == (actor ?? "");
        }
    }

    public abstract class SendSecurityFilter : SoapFilter
    {
        private readonly string actor;

        protected SendSecurityFilter(string serviceActor, bool isClient, string clientActor)
        {
            actor = isClient ? serviceActor : clientActor;
        }

        public abstract void SecureMessage(SoapEnvelope envelope, Security security);

        public override SoapFilterResult ProcessMessage(SoapEnvelope envelope)
        {
            Security security = new Security(actor);
            SecureMessage(envelope, security);
            envelope.Header.AppendChild(security.GetXml(envelope));
            return SoapFilterResult.Continue;
        }
    }

    public abstract class ReceiveSecurityFilter : SoapFilter
    {
        private readonly string actor;

        protected ReceiveSecurityFilter(string serviceActor, bool isClient, string clientActor)
        {
            actor = isClient ? clientActor : serviceActor;
        }

        public abstract void ValidateMessageSecurity(SoapEnvelope envelope, Security security);

        // The wsse:Security header meant for this side (if any) is handed over and then consumed;
        // its tokens are not read back, as nothing here checks a reply's token.
        public override SoapFilterResult ProcessMessage(SoapEnvelope envelope)
        {
            Security security = new Security(actor);
            XmlElement found = null;
            XmlElement header = envelope.FindHeader();
            if (header != null)
            {
                foreach (XmlNode node in header.ChildNodes)
                {
                    if (node is XmlElement element && element.LocalName == "Security" && element.NamespaceURI == Security.WsseNamespace && security.IsFor(element))
                    {
                        found = element;
                        string mu = element.GetAttribute("mustUnderstand", envelope.Envelope.NamespaceURI);
                        security.MustUnderstand = mu == "1" || mu == "true";
                        break;
                    }
                }
            }
            ValidateMessageSecurity(envelope, security);
            if (found != null)
            {
                header.RemoveChild(found);
            }
            return SoapFilterResult.Continue;
        }
    }
}

namespace Microsoft.Web.Services3.Security.Tokens
{
    public enum PasswordOption
    {
        SendPlainText,
        SendHashed
    }

    // wsse:UsernameToken. Plain text: Username and Password (#PasswordText). Hashed: Password
    // (#PasswordDigest) = Base64(SHA-1(nonce + Created + password)), with the Base64 nonce and the UTC
    // creation time; a fresh nonce and time are made for every message.
    public class UsernameToken
    {
        private const string ProfileNamespace = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0";
        private const string Base64Binary = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary";

        private readonly string username;
        private readonly string password;
        private readonly PasswordOption option;

        public UsernameToken(string username, string password, PasswordOption passwordOption)
        {
            this.username = username;
            this.password = password;
            option = passwordOption;
        }

        internal XmlElement GetXml(XmlDocument document)
        {
            string wsse = Microsoft.Web.Services3.Security.Security.WsseNamespace;
            string wsu = Microsoft.Web.Services3.Security.Security.WsuNamespace;
            XmlElement token = document.CreateElement("wsse", "UsernameToken", wsse);
            token.AppendChild(document.CreateElement("wsse", "Username", wsse)).InnerText = username;
            XmlElement pass = (XmlElement)token.AppendChild(document.CreateElement("wsse", "Password", wsse));
            if (option == PasswordOption.SendPlainText)
            {
                pass.SetAttribute("Type", ProfileNamespace + "#PasswordText");
                pass.InnerText = password;
                return token;
            }
            byte[] nonce = new byte[16];
            using (RandomNumberGenerator random = RandomNumberGenerator.Create())
            {
                random.GetBytes(nonce);
            }
            string created = DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", System.Globalization.CultureInfo.InvariantCulture);
            byte[] text = Encoding.UTF8.GetBytes(created + password);
            byte[] digestinput = new byte[nonce.Length + text.Length];
            nonce.CopyTo(digestinput, 0);
            text.CopyTo(digestinput, nonce.Length);
            using (SHA1 sha1 = SHA1.Create())
            {
                pass.InnerText = Convert.ToBase64String(sha1.ComputeHash(digestinput));
            }
            pass.SetAttribute("Type", ProfileNamespace + "#PasswordDigest");
            XmlElement nonceelement = (XmlElement)token.AppendChild(document.CreateElement("wsse", "Nonce", wsse));
            nonceelement.SetAttribute("EncodingType", Base64Binary);
            nonceelement.InnerText = Convert.ToBase64String(nonce);
            token.AppendChild(document.CreateElement("wsu", "Created", wsu)).InnerText = created;
            return token;
        }
    }
}
