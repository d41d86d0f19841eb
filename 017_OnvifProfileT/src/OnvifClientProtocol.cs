/*
 * Adjusts SOAP traffic for a web-services client in three layers. WSE policy assertions add client
 * output filters: one appends caller-supplied XML elements to the Header, one drops a ReplyTo
 * header when a root attribute value ends in 2004/08/addressing, and one adds a username token
 * with mustUnderstand off. ValidationExtension works on the raw text instead: it swaps the
 * addressing namespace after serialization and empties a non-empty response Header before
 * deserialization. OnvifClientProtocol sets up each HTTP request and sends certificate checks to a
 * per-device callback. It also starts a one-minute timer that aborts the most recently created
 * request when it fires.
 */
using belnotec;
using solrenor;
using Microsoft.Web.Services3;
using Microsoft.Web.Services3.Design;
using Microsoft.Web.Services3.Messaging;
using Microsoft.Web.Services3.Security;
using Microsoft.Web.Services3.Security.Tokens;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Web.Services.Protocols;
using System.Xml;

namespace belnotec {

/// <summary>
/// Appends a fixed set of extra elements to the Header of each envelope it processes; the array is
/// held by reference, so later changes to it show up in later messages.
/// </summary>
public class HeaderFilter : SoapFilter {

private XmlElement [] customheaders;

public HeaderFilter (XmlElement [] any) : base () {
customheaders =any;
}

public override SoapFilterResult ProcessMessage (SoapEnvelope envelope) {
// A null array, envelope or Header leaves the message as it is; null entries inside the array are
// skipped one at a time below.
if ((customheaders != null) && (envelope != null) && (envelope.Header != null)) {
 foreach (XmlElement element in customheaders) {
if (element != null) {
// ImportNode with deep set to true copies the element and its subtree into the envelope's own
// document; appending a node owned by another XmlDocument would throw.
XmlNode node = envelope.ImportNode (element,true);
envelope.Header.AppendChild (node);
}
}
}
return SoapFilterResult.Continue;
}
}

/// <summary>
/// Hands its elements to a new HeaderFilter each time WSE asks for a client output filter, so only
/// requests sent by the client get the extra headers.
/// </summary>
public class HeaderAssertion : PolicyAssertion {

private XmlElement [] customheaders;

public HeaderAssertion (XmlElement [] any) : base () {
customheaders =any;
}

public override SoapFilter CreateServiceInputFilter (FilterCreationContext context) {
throw new Exception ("The method or operation is not implemented.");
}

public override SoapFilter CreateServiceOutputFilter (FilterCreationContext context) {
throw new Exception ("The method or operation is not implemented.");
}

public override SoapFilter CreateClientInputFilter (FilterCreationContext context) {
// Returning null supplies no filter for replies coming back to the client.
return null;
}

public override SoapFilter CreateClientOutputFilter (FilterCreationContext context) {
return new HeaderFilter (customheaders);
}
}

/// <summary>
/// Removes the first header child named ReplyTo, but only from envelopes whose root element has an
/// attribute value ending in 2004/08/addressing.
/// </summary>
public class AddressingFilter : SoapFilter {

public override SoapFilterResult ProcessMessage (SoapEnvelope envelope) {
string wsaid = null;
XmlNode replyto;

if ((envelope == null) || (envelope.Envelope == null) || (envelope.Envelope.Attributes == null)) {
return SoapFilterResult.Continue;
}

foreach (XmlAttribute attribute in envelope.Envelope.Attributes) {
if (attribute.Value.EndsWith ("2004/08/addressing",StringComparison.Ordinal)) {
wsaid = attribute.LocalName;
break;
}
}

// wsaid serves only as a found flag from here on; its text is not read again.
if (wsaid == null) {
return SoapFilterResult.Continue;
}

if ((envelope.Header == null) || (envelope.Header.ChildNodes == null)) {
return SoapFilterResult.Continue;
}

replyto = null;

foreach (XmlNode node in envelope.Header.ChildNodes) {
// The match goes by LocalName alone, so a ReplyTo under any prefix or namespace is taken.
if ((node.Prefix != null) && (node.LocalName != null) && (node.LocalName == "ReplyTo")) {
replyto =node;
break;
}
}

// Only the first ReplyTo is removed; the loop breaks before removal, so ChildNodes is not changed
// while it is being enumerated.
if (replyto != null) {
envelope.Header.RemoveChild (replyto);
}

return SoapFilterResult.Continue;
}
}

public class AddressingAssertion : PolicyAssertion {

public override SoapFilter CreateServiceInputFilter (FilterCreationContext context) {
throw new Exception ("The method or operation is not implemented.");
}

public override SoapFilter CreateServiceOutputFilter (FilterCreationContext context) {
throw new Exception ("The method or operation is not implemented.");
}

public override SoapFilter CreateClientInputFilter (FilterCreationContext context) {
return null;
}

public override SoapFilter CreateClientOutputFilter (FilterCreationContext context) {
return new AddressingFilter ();
}
}

/// <summary>
/// Rewrites message text through the SOAP extension stream chain: ChainStream gives the serializer
/// a MemoryStream in place of the wire stream, and ProcessMessage copies between the two at the
/// matching stage.
/// </summary>
public class ValidationExtension : SoapExtension {

private System.IO.Stream oldstream;
private System.IO.Stream newstream;

/// <summary>
/// oldstream is the stream next to the wire and newstream the buffer this extension exposes;
/// copymessage and validatemessage both depend on these fields, so ChainStream has to run before
/// either stage.
/// </summary>
public override System.IO.Stream ChainStream (System.IO.Stream stream) {
oldstream =stream;
newstream =new System.IO.MemoryStream ();
return newstream;
}

public override object GetInitializer (System.Web.Services.Protocols.LogicalMethodInfo methodInfo,System.Web.Services.Protocols.SoapExtensionAttribute attribute) {
return null;
}

public override object GetInitializer (System.Type WebServiceType) {
return null;
}

public override void Initialize (object initializer) {
}

/// <summary>
/// AfterSerialize is the sending side: the request sits in newstream and must be copied out.
/// BeforeDeserialize is the receiving side: the response must be moved into newstream first. If a
/// stage skipped its copy, the request would never reach the wire, or the deserializer would read
/// an empty buffer.
/// </summary>
public override void ProcessMessage (System.Web.Services.Protocols.SoapMessage message) {
switch (message.Stage) {
case System.Web.Services.Protocols.SoapMessageStage.AfterSerialize:
copymessage (message);
break;
case System.Web.Services.Protocols.SoapMessageStage.BeforeSerialize:
case System.Web.Services.Protocols.SoapMessageStage.AfterDeserialize:
break;
case System.Web.Services.Protocols.SoapMessageStage.BeforeDeserialize:
validatemessage (message);
break;
}
}

private void copymessage (System.Web.Services.Protocols.SoapMessage message) {
// Rewind the buffer the serializer just filled; otherwise ReadToEnd would start at the end and
// return an empty string.
newstream.Position =0;

System.IO.StreamReader sr =new System.IO.StreamReader (newstream);
System.IO.StreamWriter sw =new System.IO.StreamWriter (oldstream);

string request =sr.ReadToEnd ();
if (message != null) {
// Before the text goes to the wire stream, the outgoing 2004/08 addressing namespace text is
// swapped for the 2005/08 one.
request =updateaddressingnamespace (request);
}

sw.Write (request);
// Flush pushes the writer's buffer into oldstream; the writer is left undisposed, since disposing
// a StreamWriter also closes the stream under it.
sw.Flush ();
}

private void validatemessage (System.Web.Services.Protocols.SoapMessage message) {
System.IO.StreamReader sr =new System.IO.StreamReader (oldstream);
int pos,pos2,pos3,pos4;
System.IO.StreamWriter sw =new System.IO.StreamWriter (newstream);

string request =sr.ReadToEnd ();
// Example: for "<s:Envelope xmlns:s=...>", pos is 2 (the colon), pos2 finds the '<' at 0 and
// prefix becomes "s". The search needs a space after Envelope, so a start tag without attributes
// leaves pos at -1 and no prefix.
pos =request.IndexOf (":Envelope ",StringComparison.Ordinal);

pos4 =0;
string prefix ="";
if (pos > -1) {
pos2 =request.LastIndexOf ("<",pos,StringComparison.Ordinal);
if (pos2 > -1) { // there should be a prefix
prefix =request.Substring (pos2 +1,pos -pos2 -1);
}
pos4 =request.IndexOf (">",pos,StringComparison.Ordinal);
// Ok it seems it can be only the old ws addressing namespace within the ws header...
if ((pos4 > -1) && (request.IndexOf ("http://schemas.xmlsoap.org/ws/2004/08/addressing",pos,pos4 -pos,StringComparison.Ordinal) > 0)) {
// This swap only happens when the namespace appears between pos and the '>' ending the Envelope
// start tag. The old URI has 48 characters and the new one 36, which is where the 12-character
// shift of pos4 comes from.
request =StringHelper.SafeReplace (request,"http://schemas.xmlsoap.org/ws/2004/08/addressing","http://www.w3.org/2005/08/addressing",true,false);
// Anyway if replacement then "http://schemas.xmlsoap.org/ws/2004/08/addressing" -> "http://www.w3.org/2005/08/addressing"
// is shortened by 12 characters anyway
pos4 -=12;
}
}

// A missing '>' leaves pos4 at -1; clamping it to 0 keeps the Header search start valid.
if (pos4 < 0) {
pos4 =0;
}

string entry ="";
string exit ="";
// With no prefix there is no Header tag to look for, so pos2 is set to -1 and the text passes
// through unchanged.
if (prefix == "") {
pos2 =-1;
} else {
// entry matches only a Header start tag with no attributes, such as <s:Header>; any other form
// leaves the Header as received.
entry ="<" + prefix + ":Header>";
exit ="</" + prefix + ":Header>";
// Header can not be missing
pos2 =request.IndexOf (entry,pos4,StringComparison.Ordinal);
}
// Allright, let's empty the Header if it has content (not including the Body -yet- !)
if (pos2 > -1) {
// pos3 is the first closing Header tag after the start tag; the Body follows it and is not
// touched.
pos3 =request.IndexOf (exit,pos2,StringComparison.Ordinal);
if (pos3 > -1) {
pos2 +=entry.Length;
// Example: <s:Header><a/></s:Header> becomes <s:Header />, while <s:Header></s:Header> has an
// empty span between the tags and stays as it is.
if (request.Substring (pos2,pos3 -pos2) != "") { // date_and_time request is not concerned by my modification!
pos2 -=entry.Length;
// The removal runs from the '<' of the start tag through the end of the closing tag (pos3 plus
// exit's length), and the empty element is then inserted at the same index.
request =request.Remove (pos2,pos3 +exit.Length -pos2);
request =request.Insert (pos2,"<" + prefix + ":Header />");
}
}
}

sw.Write (request);
sw.Flush ();

// Rewind so the deserializer reads the rewritten response from its first character.
newstream.Position =0;
}

private string updateaddressingnamespace (string request) {
return StringHelper.SafeReplace (request,"schemas.xmlsoap.org/ws/2004/08/addressing","www.w3.org/2005/08/addressing",true,false);
}
}

public class SecurityReceiveFilter : ReceiveSecurityFilter {

public SecurityReceiveFilter (SecurityAssertion assertion) : base (assertion.ServiceActor,true,assertion.ClientActor) {
}

public override void ValidateMessageSecurity (SoapEnvelope envelope,Microsoft.Web.Services3.Security.Security security) {
}

public override SoapFilterResult ProcessMessage (SoapEnvelope envelope) {
return base.ProcessMessage (envelope);
}
}

/// <summary>
/// Puts the one UsernameToken it was built with into the security header of each outgoing message.
/// </summary>
public class SecuritySendFilter : SendSecurityFilter {

private UsernameToken usernametoken;

public SecuritySendFilter (SecurityAssertion assertion,UsernameToken token) : base (assertion.ServiceActor,true,assertion.ClientActor) {
usernametoken =token;
}

public override void SecureMessage (SoapEnvelope envelope,Microsoft.Web.Services3.Security.Security security) {
// no password digest, no nonce, no timestamp
security.Tokens.Add (usernametoken);
// With MustUnderstand false, SOAP rules do not require a receiver that does not process the
// Security header to fault on it.
security.MustUnderstand =false;
}
}

/// <summary>
/// One token instance is shared by every send filter this assertion creates; receive filters are
/// built from the assertion alone.
/// </summary>
public class SecurityAssertion : SecurityPolicyAssertion {

private UsernameToken usernametoken;

public SecurityAssertion (UsernameToken token) : base () {
usernametoken =token;
}

public override SoapFilter CreateServiceInputFilter (FilterCreationContext context) {
throw new Exception ("The method or operation is not implemented.");
}

public override SoapFilter CreateServiceOutputFilter (FilterCreationContext context) {
throw new Exception ("The method or operation is not implemented.");
}

public override SoapFilter CreateClientInputFilter (FilterCreationContext context) {
return new SecurityReceiveFilter (this);
}

public override SoapFilter CreateClientOutputFilter (FilterCreationContext context) {
return new SecuritySendFilter (this,usernametoken);
}
}

public class OnvifClientProtocol : WebServicesClientProtocol {

private const int MAXDURATIONINTERVAL =60000; // one minute max per request
/// <summary>
/// Passed as the first argument of each certificate check, so one callback can serve several
/// devices.
/// </summary>
private short onvifdeviceid;
private DeviceCertificateCallback onvifcertificatecallback;
/// <summary>
/// Holds only the request made most recently by GetWebRequest; completetimercallback aborts
/// whatever it holds when the timer fires.
/// </summary>
private HttpWebRequest corerequest;
private Timer completetimer;

public OnvifClientProtocol (short deviceid,DeviceCertificateCallback callback) : base () {
onvifdeviceid =deviceid;
onvifcertificatecallback =callback;
}

protected override WebRequest GetWebRequest (Uri uri) {
HttpWebRequest result =(HttpWebRequest)base.GetWebRequest (uri);

// With Expect100Continue off, the body goes out with the headers rather than after a 100 reply;
// KeepAlive false sends Connection: close, and a null Proxy connects straight to the device.
result.ServicePoint.Expect100Continue =false;
result.KeepAlive =false;
result.Proxy =null;
// ConnectionLimit belongs to the ServicePoint shared by all requests to this host, so raising it
// to 1000 affects every client of that endpoint, not just this request.
if (result.ServicePoint.ConnectionLimit != 1000) { // must fix the Connection Leak exception
result.ServicePoint.ConnectionLimit =1000;
}

if (onvifcertificatecallback != null) {
// The delegate captures this instance's device id and callback, and its bool result decides
// whether the server certificate is accepted; without a callback, the request's check is left as
// it was.
result.ServerCertificateValidationCallback =delegate (object sender,X509Certificate certificate,X509Chain chain,SslPolicyErrors sslpolicyerrors) {
return onvifcertificatecallback (onvifdeviceid,certificate,chain,sslpolicyerrors);
};
}

corerequest =result;
// One-shot timer: it is due after 60000 ms and has Infinite as its period, so it fires once.
completetimer =new Timer (completetimercallback,null,MAXDURATIONINTERVAL,System.Threading.Timeout.Infinite);

return result;
}

protected override void Dispose (bool disposing) {
if (completetimer != null) {
try {
// Change to Infinite stops a pending fire before Dispose; any exception, such as
// ObjectDisposedException from a timer already disposed, is ignored.
completetimer.Change (System.Threading.Timeout.Infinite,System.Threading.Timeout.Infinite);
} catch {
}
completetimer.Dispose ();
}

base.Dispose (disposing);
}

private void completetimercallback (object state) {
try {
// Abort makes the pending request fail instead of waiting; ?. skips a null corerequest, and errors
// from Abort are discarded because nothing awaits this callback.
corerequest?.Abort ();
} catch {
}
}
}
}
