/*
 * Extends DeviceBinding with completion events for 802.1X, wireless, system URI, firmware upgrade,
 * system restore and storage configuration calls. It also adds the SOAP operations GetServices,
 * GetServiceCapabilities, GetDeviceInformation, SetSystemDateAndTime, GetSystemDateAndTime and
 * SetSystemFactoryDefault. Each operation comes in three calling styles that pass the same
 * operation name and argument order to Invoke, BeginInvoke/EndInvoke and InvokeAsync: a blocking
 * call, a Begin/End pair and an event-based Async form. The Async form creates its
 * SendOrPostCallback on first use; on completion that callback wraps the InvokeCompletedEventArgs
 * in an argument object and raises the matching Completed event if it has subscribers. Results
 * come back as an object array with the return value at index 0 and out parameters after it, in
 * declaration order.
 */
namespace OnvifProfileT {
    using System.Web.Services;
    using System.ComponentModel;
    using System.Web.Services.Protocols;
    using System;
    using System.Xml.Serialization;

    public partial class DeviceBinding {
        
        /// <remarks/>
        public event SetDot1XConfigurationCompletedEventHandler SetDot1XConfigurationCompleted {
            // Both accessors use bz, so -= can take back a handler added through this event; the
            // other events here each have their own member, from ca through cn.
            add {
                this.bz += value;
            }
            remove {
                this.bz -= value;
            }
        }
        
        /// <remarks/>
        public event GetDot1XConfigurationCompletedEventHandler GetDot1XConfigurationCompleted {
            // GetDot1XConfigurationCompleted (ca) and the plural GetDot1XConfigurationsCompleted
            // (cb) are kept apart, so a handler for one call is not attached to the other.
            add {
                this.ca += value;
            }
            remove {
                this.ca -= value;
            }
        }
        
        /// <remarks/>
        public event GetDot1XConfigurationsCompletedEventHandler GetDot1XConfigurationsCompleted {
            add {
                this.cb += value;
            }
            remove {
                this.cb -= value;
            }
        }
        
        /// <remarks/>
        public event DeleteDot1XConfigurationCompletedEventHandler DeleteDot1XConfigurationCompleted {
            add {
                this.cc += value;
            }
            remove {
                this.cc -= value;
            }
        }
        
        /// <remarks/>
        public event GetDot11CapabilitiesCompletedEventHandler GetDot11CapabilitiesCompleted {
            add {
                this.cd += value;
            }
            remove {
                this.cd -= value;
            }
        }
        
        /// <remarks/>
        public event GetDot11StatusCompletedEventHandler GetDot11StatusCompleted {
            add {
                this.ce += value;
            }
            remove {
                this.ce -= value;
            }
        }
        
        /// <remarks/>
        public event ScanAvailableDot11NetworksCompletedEventHandler ScanAvailableDot11NetworksCompleted {
            add {
                this.cf += value;
            }
            remove {
                this.cf -= value;
            }
        }
        
        /// <remarks/>
        public event GetSystemUrisCompletedEventHandler GetSystemUrisCompleted {
            add {
                this.cg += value;
            }
            remove {
                this.cg -= value;
            }
        }
        
        /// <remarks/>
        public event StartFirmwareUpgradeCompletedEventHandler StartFirmwareUpgradeCompleted {
            add {
                this.ch += value;
            }
            remove {
                this.ch -= value;
            }
        }
        
        /// <remarks/>
        public event StartSystemRestoreCompletedEventHandler StartSystemRestoreCompleted {
            add {
                this.ci += value;
            }
            remove {
                this.ci -= value;
            }
        }
        
        /// <remarks/>
        public event GetStorageConfigurationsCompletedEventHandler GetStorageConfigurationsCompleted {
            // The five storage configuration events use cj to cn in list, create, get, set and
            // delete order.
            add {
                this.cj += value;
            }
            remove {
                this.cj -= value;
            }
        }
        
        /// <remarks/>
        public event CreateStorageConfigurationCompletedEventHandler CreateStorageConfigurationCompleted {
            add {
                this.ck += value;
            }
            remove {
                this.ck -= value;
            }
        }
        
        /// <remarks/>
        public event GetStorageConfigurationCompletedEventHandler GetStorageConfigurationCompleted {
            add {
                this.cl += value;
            }
            remove {
                this.cl -= value;
            }
        }
        
        /// <remarks/>
        public event SetStorageConfigurationCompletedEventHandler SetStorageConfigurationCompleted {
            add {
                this.cm += value;
            }
            remove {
                this.cm -= value;
            }
        }
        
        /// <remarks/>
        public event DeleteStorageConfigurationCompletedEventHandler DeleteStorageConfigurationCompleted {
            add {
                this.cn += value;
            }
            remove {
                this.cn -= value;
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetServices", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Service")]
        public Service[] GetServices(bool IncludeCapability) {
            // Invoke wraps IncludeCapability in a GetServices element in the device namespace and
            // sends it with the attribute's action URI. It blocks until the reply is parsed, and a
            // SOAP fault from the device is thrown here as a SoapException.
            object[] results = this.Invoke("GetServices", new object[] {
                        IncludeCapability});
            // results[0] holds the reply's Service elements gathered into one array, as the return
            // attribute names them.
            return ((Service[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetServices(bool IncludeCapability, System.AsyncCallback callback, object asyncState) {
            // Starts the same request without blocking; callback and asyncState are handed
            // through, and the returned IAsyncResult must later be passed to EndGetServices.
            return this.BeginInvoke("GetServices", new object[] {
                        IncludeCapability}, callback, asyncState);
        }
        
        /// <remarks/>
        public Service[] EndGetServices(System.IAsyncResult asyncResult) {
            // EndInvoke waits if the call is still running and rethrows any error it met, then
            // yields the same results layout as the blocking form.
            object[] results = this.EndInvoke(asyncResult);
            return ((Service[])(results[0]));
        }
        
        /// <remarks/>
        public void GetServicesAsync(bool IncludeCapability) {
            // Forwards with a null userState.
            this.GetServicesAsync(IncludeCapability, null);
        }
        
        /// <remarks/>
        public void GetServicesAsync(bool IncludeCapability, object userState) {
            // The callback is created on the first call and kept, so later calls reuse one
            // delegate instead of allocating a new one each time.
            if ((this.GetServicesOperationCompleted == null)) {
                this.GetServicesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetServicesOperationCompleted);
            }
            // InvokeAsync returns at once; on completion it posts the callback through the
            // synchronization context captured here, so in UI applications handlers run on the
            // calling thread. userState comes back unchanged and is also the key CancelAsync looks
            // the call up by.
            this.InvokeAsync("GetServices", new object[] {
                        IncludeCapability}, this.GetServicesOperationCompleted, userState);
        }
        
        private void OnGetServicesOperationCompleted(object arg) {
            // With no subscribers nothing is raised, and the outcome, error included, goes
            // unobserved.
            if ((this.GetServicesCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // Results, Error, Cancelled and UserState are passed straight across into the
                // event's argument object.
                this.GetServicesCompleted(this, new GetServicesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetServiceCapabilities", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Capabilities")]
        public DeviceServiceCapabilities GetServiceCapabilities() {
            // An empty argument array gives a request element with no children; the reply's
            // Capabilities element becomes results[0].
            object[] results = this.Invoke("GetServiceCapabilities", new object[0]);
            return ((DeviceServiceCapabilities)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetServiceCapabilities(System.AsyncCallback callback, object asyncState) {
            // With no operation arguments, only the callback and state travel with BeginInvoke.
            return this.BeginInvoke("GetServiceCapabilities", new object[0], callback, asyncState);
        }
        
        /// <remarks/>
        public DeviceServiceCapabilities EndGetServiceCapabilities(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((DeviceServiceCapabilities)(results[0]));
        }
        
        /// <remarks/>
        public void GetServiceCapabilitiesAsync() {
            this.GetServiceCapabilitiesAsync(null);
        }
        
        /// <remarks/>
        public void GetServiceCapabilitiesAsync(object userState) {
            // This uses the same pattern as GetServicesAsync but with its own callback field, so
            // completions of the two operations never cross.
            if ((this.GetServiceCapabilitiesOperationCompleted == null)) {
                this.GetServiceCapabilitiesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetServiceCapabilitiesOperationCompleted);
            }
            this.InvokeAsync("GetServiceCapabilities", new object[0], this.GetServiceCapabilitiesOperationCompleted, userState);
        }
        
        private void OnGetServiceCapabilitiesOperationCompleted(object arg) {
            if ((this.GetServiceCapabilitiesCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                this.GetServiceCapabilitiesCompleted(this, new GetServiceCapabilitiesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetDeviceInformation", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Manufacturer")]
        public string GetDeviceInformation(out string Model, out string FirmwareVersion, out string SerialNumber, out string HardwareId) {
            // The reply maps to five strings: results[0] is the element the return attribute names
            // Manufacturer, and results[1] to [4] fill Model, FirmwareVersion, SerialNumber and
            // HardwareId in that order. Each out parameter is assigned before return, as C#
            // requires, even when the value came back null.
            object[] results = this.Invoke("GetDeviceInformation", new object[0]);
            Model = ((string)(results[1]));
            FirmwareVersion = ((string)(results[2]));
            SerialNumber = ((string)(results[3]));
            HardwareId = ((string)(results[4]));
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetDeviceInformation(System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetDeviceInformation", new object[0], callback, asyncState);
        }
        
        /// <remarks/>
        public string EndGetDeviceInformation(System.IAsyncResult asyncResult, out string Model, out string FirmwareVersion, out string SerialNumber, out string HardwareId) {
            // Same index layout as the blocking call: 0 is the return value and 1 to 4 are the out
            // values.
            object[] results = this.EndInvoke(asyncResult);
            Model = ((string)(results[1]));
            FirmwareVersion = ((string)(results[2]));
            SerialNumber = ((string)(results[3]));
            HardwareId = ((string)(results[4]));
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public void GetDeviceInformationAsync() {
            this.GetDeviceInformationAsync(null);
        }
        
        /// <remarks/>
        public void GetDeviceInformationAsync(object userState) {
            if ((this.GetDeviceInformationOperationCompleted == null)) {
                this.GetDeviceInformationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetDeviceInformationOperationCompleted);
            }
            this.InvokeAsync("GetDeviceInformation", new object[0], this.GetDeviceInformationOperationCompleted, userState);
        }
        
        private void OnGetDeviceInformationOperationCompleted(object arg) {
            if ((this.GetDeviceInformationCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // The argument object is given the whole five-element results array, not just the
                // manufacturer string.
                this.GetDeviceInformationCompleted(this, new GetDeviceInformationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/SetSystemDateAndTime", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetSystemDateAndTime(SetDateTimeType DateTimeType, bool DaylightSavings, TimeZone TimeZone, DateTime UTCDateTime) {
            // Invoke matches the arguments by position against the method's parameters, so they
            // must stay in this order; nothing is read back because the operation returns nothing.
            this.Invoke("SetSystemDateAndTime", new object[] {
                        DateTimeType,
                        DaylightSavings,
                        TimeZone,
                        UTCDateTime});
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginSetSystemDateAndTime(SetDateTimeType DateTimeType, bool DaylightSavings, TimeZone TimeZone, DateTime UTCDateTime, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetSystemDateAndTime", new object[] {
                        DateTimeType,
                        DaylightSavings,
                        TimeZone,
                        UTCDateTime}, callback, asyncState);
        }
        
        /// <remarks/>
        public void EndSetSystemDateAndTime(System.IAsyncResult asyncResult) {
            // EndInvoke is still required with no result: it completes the call and rethrows any
            // failure.
            this.EndInvoke(asyncResult);
        }
        
        /// <remarks/>
        public void SetSystemDateAndTimeAsync(SetDateTimeType DateTimeType, bool DaylightSavings, TimeZone TimeZone, DateTime UTCDateTime) {
            this.SetSystemDateAndTimeAsync(DateTimeType, DaylightSavings, TimeZone, UTCDateTime, null);
        }
        
        /// <remarks/>
        public void SetSystemDateAndTimeAsync(SetDateTimeType DateTimeType, bool DaylightSavings, TimeZone TimeZone, DateTime UTCDateTime, object userState) {
            // The first call stores the callback in SetSystemDateAndTimeOperationCompleted, and
            // every later call reuses it.
            if ((this.SetSystemDateAndTimeOperationCompleted == null)) {
                this.SetSystemDateAndTimeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetSystemDateAndTimeOperationCompleted);
            }
            this.InvokeAsync("SetSystemDateAndTime", new object[] {
                        DateTimeType,
                        DaylightSavings,
                        TimeZone,
                        UTCDateTime}, this.SetSystemDateAndTimeOperationCompleted, userState);
        }
        
        private void OnSetSystemDateAndTimeOperationCompleted(object arg) {
            if ((this.SetSystemDateAndTimeCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // With no return value there are no Results to carry, so the plain
                // AsyncCompletedEventArgs is used with only Error, Cancelled and UserState.
                this.SetSystemDateAndTimeCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetSystemDateAndTime", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("SystemDateAndTime")]
        public SystemDateTime GetSystemDateAndTime() {
            // The reply's SystemDateAndTime element is deserialized into a SystemDateTime and
            // returned from results[0].
            object[] results = this.Invoke("GetSystemDateAndTime", new object[0]);
            return ((SystemDateTime)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetSystemDateAndTime(System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetSystemDateAndTime", new object[0], callback, asyncState);
        }
        
        /// <remarks/>
        public SystemDateTime EndGetSystemDateAndTime(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((SystemDateTime)(results[0]));
        }
        
        /// <remarks/>
        public void GetSystemDateAndTimeAsync() {
            this.GetSystemDateAndTimeAsync(null);
        }
        
        /// <remarks/>
        public void GetSystemDateAndTimeAsync(object userState) {
            if ((this.GetSystemDateAndTimeOperationCompleted == null)) {
                this.GetSystemDateAndTimeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetSystemDateAndTimeOperationCompleted);
            }
            this.InvokeAsync("GetSystemDateAndTime", new object[0], this.GetSystemDateAndTimeOperationCompleted, userState);
        }
        
        private void OnGetSystemDateAndTimeOperationCompleted(object arg) {
            if ((this.GetSystemDateAndTimeCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // Unlike the Set operations, this wraps invokeArgs.Results so that the
                // SystemDateTime reaches the handler.
                this.GetSystemDateAndTimeCompleted(this, new GetSystemDateAndTimeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/SetSystemFactoryDefault", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetSystemFactoryDefault(FactoryDefaultType FactoryDefault) {
            // Sends the single FactoryDefault value and returns once the response arrives, or
            // throws if a fault comes back.
            this.Invoke("SetSystemFactoryDefault", new object[] {
                        FactoryDefault});
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginSetSystemFactoryDefault(FactoryDefaultType FactoryDefault, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetSystemFactoryDefault", new object[] {
                        FactoryDefault}, callback, asyncState);
        }
        
        /// <remarks/>
        public void EndSetSystemFactoryDefault(System.IAsyncResult asyncResult) {
            // The call is only finished once EndInvoke runs, even though there is no value to
            // return.
            this.EndInvoke(asyncResult);
        }
        
        /// <remarks/>
        public void SetSystemFactoryDefaultAsync(FactoryDefaultType FactoryDefault) {
            this.SetSystemFactoryDefaultAsync(FactoryDefault, null);
        }
        
        /// <remarks/>
        public void SetSystemFactoryDefaultAsync(FactoryDefaultType FactoryDefault, object userState) {
            // As in the other Async forms, the first call creates the callback and later calls
            // reuse the stored delegate.
            if ((this.SetSystemFactoryDefaultOperationCompleted == null)) {
                this.SetSystemFactoryDefaultOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetSystemFactoryDefaultOperationCompleted);
            }
            this.InvokeAsync("SetSystemFactoryDefault", new object[] {
                        FactoryDefault}, this.SetSystemFactoryDefaultOperationCompleted, userState);
        }
        
        private void OnSetSystemFactoryDefaultOperationCompleted(object arg) {
            if ((this.SetSystemFactoryDefaultCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // As with SetSystemDateAndTime, only the error, the cancellation flag and the
                // state are reported.
                this.SetSystemFactoryDefaultCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
    }
}
