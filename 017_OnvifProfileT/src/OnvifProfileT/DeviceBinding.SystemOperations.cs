/*
 * Client proxy methods for the device service's system operations: firmware upgrade, reboot,
 * backup and restore, logs, support data, scopes, discovery modes and DP addresses. Each operation
 * hands its operation name and a positional argument array to the inherited invocation members,
 * through up to three call styles: a blocking call that returns the first result, a Begin/End pair
 * built on IAsyncResult, and an XxxAsync pair that completes through a SendOrPostCallback created
 * on first use. That callback's private handler turns the InvokeCompletedEventArgs into typed or
 * plain completion arguments and raises the matching Completed event. Every form of one operation
 * passes the same name string, which equals the name of the attributed synchronous method.
 */
using System;
using System.ComponentModel; 
using System.Xml.Serialization; 
using System.Web.Services; 
using System.Web.Services.Protocols; 
using System.CodeDom.Compiler; 

namespace OnvifProfileT {

    public partial class DeviceBinding : cOnvifClientProtocol {
        /// <summary>
        /// The first argument is the SOAP action URI. Literal use with the Wrapped style sends the
        /// arguments as child elements of a wrapper element named after the operation, in the
        /// request namespace, and reads the reply from the response namespace. Every operation
        /// below repeats this attribute shape and changes only the action URI.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/UpgradeSystemFirmware", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        [return: XmlElementAttribute("Message")]
        public string UpgradeSystemFirmware(AttachmentData Firmware) {
            // Blocks until the device replies, and a SOAP fault arrives as an exception rather
            // than as a result. The argument array is positional, so its order has to follow this
            // method's parameter order.
            object[] results = this.Invoke("UpgradeSystemFirmware", new object[] {            
                    Firmware});
            // The reply element named Message by the return attribute is deserialized into the
            // first slot of results, which the cast expects to hold a string.
            return ((string)(results[0]));
        }

        /// <summary>
        /// Starts the same request without waiting. The callback and asyncState come back through
        /// the returned IAsyncResult, which must be passed to EndUpgradeSystemFirmware to get the
        /// reply.
        /// </summary>
        public System.IAsyncResult BeginUpgradeSystemFirmware(AttachmentData Firmware, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("UpgradeSystemFirmware", new object[] {
                        Firmware}, callback, asyncState);
        }

        public string EndUpgradeSystemFirmware(System.IAsyncResult asyncResult) {
            // Waits for the request begun by BeginUpgradeSystemFirmware if it is still running.
            // Any failure of that request surfaces here, not in Begin.
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }

        public void UpgradeSystemFirmwareAsync(AttachmentData Firmware) {
            // Passes a null user state, so a handler cannot tell this call from other calls by
            // looking at UserState.
            this.UpgradeSystemFirmwareAsync(Firmware, null);
        }

        public void UpgradeSystemFirmwareAsync(AttachmentData Firmware, object userState) {
            // The callback delegate is created once, on first use, and kept in the field, so later
            // calls reuse it instead of building a new delegate each time.
            if ((this.UpgradeSystemFirmwareOperationCompleted == null)) {
                this.UpgradeSystemFirmwareOperationCompleted = new System.Threading.SendOrPostCallback(this.OnUpgradeSystemFirmwareOperationCompleted);
            }
            // Returns before the reply arrives. The outcome is reported only through
            // OnUpgradeSystemFirmwareOperationCompleted, which receives userState unchanged.
            this.InvokeAsync("UpgradeSystemFirmware", new object[] {
                        Firmware}, this.UpgradeSystemFirmwareOperationCompleted, userState);
        }

        /// <summary>
        /// Receives the finished call's InvokeCompletedEventArgs. When no handler is attached, the
        /// outcome, including any error, is dropped without notice.
        /// </summary>
        private void OnUpgradeSystemFirmwareOperationCompleted(object arg) {
            if ((this.UpgradeSystemFirmwareCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // Copies the results array, error, cancellation flag and user state into the
                // operation's own argument type, so handlers get the reply in typed form instead
                // of as a bare object array.
                this.UpgradeSystemFirmwareCompleted(this, new UpgradeSystemFirmwareCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// A reboot request takes no parameters but still has a reply, the Message element, which
        /// the synchronous form returns as a string.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/SystemReboot", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        [return: XmlElementAttribute("Message")]
        public string SystemReboot() {
            // The empty array matches the empty parameter list, so only the wrapper element is
            // sent.
            object[] results = this.Invoke("SystemReboot", new object[0]);
            return ((string)(results[0]));
        }
        
        public System.IAsyncResult BeginSystemReboot(System.AsyncCallback callback, object asyncState) {
            // No request arguments to pack, so only the callback and state travel with the call.
            return this.BeginInvoke("SystemReboot", new object[0], callback, asyncState);
        }
        
        public string EndSystemReboot(System.IAsyncResult asyncResult) {
            // Must be given the IAsyncResult from BeginSystemReboot; the string it returns is the
            // same Message element the blocking form returns.
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }
        
        public void SystemRebootAsync() {
            // Overload without a user state; it passes null through to the full form.
            this.SystemRebootAsync(null);
        }
        
        public void SystemRebootAsync(object userState) {
            // Same lazy set-up as the other operations: the reboot callback field is filled only
            // on the first asynchronous reboot.
            if ((this.SystemRebootOperationCompleted == null)) {
                this.SystemRebootOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSystemRebootOperationCompleted);
            }
            // The reboot result reaches callers only through SystemRebootCompleted, so a handler
            // must be attached beforehand to see the Message text.
            this.InvokeAsync("SystemReboot", new object[0], this.SystemRebootOperationCompleted, userState);
        }
        
        private void OnSystemRebootOperationCompleted(object arg) {
            if ((this.SystemRebootCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // Results travel inside SystemRebootCompletedEventArgs, so a handler reads the
                // message from there rather than from a return value.
                this.SystemRebootCompleted(this, new SystemRebootCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// No return attribute and a void result: the reply carries no value to read.
        /// XmlElementAttribute on the array parameter sends each BackupFile as a sibling
        /// BackupFiles element with no enclosing array element, so a null array and an empty array
        /// both send no such elements.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/RestoreSystem", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        public void RestoreSystem([XmlElementAttribute("BackupFiles")] BackupFile[] BackupFiles) {
            // The returned array is ignored because the reply has no content to read; a fault
            // still throws.
            this.Invoke("RestoreSystem", new object[] {
                        BackupFiles});
        }
        
        public System.IAsyncResult BeginRestoreSystem(BackupFile[] BackupFiles, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("RestoreSystem", new object[] {
                        BackupFiles}, callback, asyncState);
        }
        
        /// <summary>
        /// EndInvoke is called only to wait for the restore and to surface its error, since there
        /// is nothing to return.
        /// </summary>
        public void EndRestoreSystem(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void RestoreSystemAsync(BackupFile[] BackupFiles) {
            // Delegates with a null user state, the same as the other single-argument Async
            // overloads.
            this.RestoreSystemAsync(BackupFiles, null);
        }
        
        public void RestoreSystemAsync(BackupFile[] BackupFiles, object userState) {
            if ((this.RestoreSystemOperationCompleted == null)) {
                this.RestoreSystemOperationCompleted = new System.Threading.SendOrPostCallback(this.OnRestoreSystemOperationCompleted);
            }
            // The backup file array is passed by reference into the argument array, so changing it
            // before the request is serialized would change what gets sent.
            this.InvokeAsync("RestoreSystem", new object[] {
                        BackupFiles}, this.RestoreSystemOperationCompleted, userState);
        }
        
        private void OnRestoreSystemOperationCompleted(object arg) {
            if ((this.RestoreSystemCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // The plain AsyncCompletedEventArgs is used because a restore returns no value:
                // handlers see only the error, the cancellation flag and the user state.
                this.RestoreSystemCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// The reply's repeated BackupFiles elements are gathered into a single array, the mirror
        /// image of how RestoreSystem sends them.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetSystemBackup", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        [return: XmlElementAttribute("BackupFiles")]
        public BackupFile[] GetSystemBackup() {
            object[] results = this.Invoke("GetSystemBackup", new object[0]);
            // The cast takes the whole deserialized array from the first slot, not one element of
            // it.
            return ((BackupFile[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetSystemBackup(System.AsyncCallback callback, object asyncState) {
            // Begin form of the backup download; the array is only available after
            // EndGetSystemBackup.
            return this.BeginInvoke("GetSystemBackup", new object[0], callback, asyncState);
        }
        
        public BackupFile[] EndGetSystemBackup(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Returns the same array the blocking form would return for this request.
            return ((BackupFile[])(results[0]));
        }
        
        public void GetSystemBackupAsync() {
            this.GetSystemBackupAsync(null);
        }
        
        public void GetSystemBackupAsync(object userState) {
            // The backup callback field is created on first use; later calls share the one
            // delegate.
            if ((this.GetSystemBackupOperationCompleted == null)) {
                this.GetSystemBackupOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetSystemBackupOperationCompleted);
            }
            this.InvokeAsync("GetSystemBackup", new object[0], this.GetSystemBackupOperationCompleted, userState);
        }
        
        private void OnGetSystemBackupOperationCompleted(object arg) {
            if ((this.GetSystemBackupCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // Handlers reach the backup array through GetSystemBackupCompletedEventArgs, which
                // wraps the raw results array.
                this.GetSystemBackupCompleted(this, new GetSystemBackupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// The single LogType argument decides which log the device returns, and the reply element
        /// SystemLog is deserialized into a SystemLog object.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetSystemLog", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        [return: XmlElementAttribute("SystemLog")]
        public SystemLog GetSystemLog(SystemLogType LogType) {
            // The argument array has one slot because the request has exactly one parameter.
            object[] results = this.Invoke("GetSystemLog", new object[] {
                        LogType});
            return ((SystemLog)(results[0]));
        }
        
        public System.IAsyncResult BeginGetSystemLog(SystemLogType LogType, System.AsyncCallback callback, object asyncState) {
            // LogType is packed the same way as in the blocking call, so both forms send identical
            // requests.
            return this.BeginInvoke("GetSystemLog", new object[] {
                        LogType}, callback, asyncState);
        }
        
        public SystemLog EndGetSystemLog(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Casts the first result to SystemLog, as the blocking form does.
            return ((SystemLog)(results[0]));
        }
        
        public void GetSystemLogAsync(SystemLogType LogType) {
            // Single-argument overload; LogType passes through and the user state is null.
            this.GetSystemLogAsync(LogType, null);
        }
        
        public void GetSystemLogAsync(SystemLogType LogType, object userState) {
            if ((this.GetSystemLogOperationCompleted == null)) {
                this.GetSystemLogOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetSystemLogOperationCompleted);
            }
            // LogType is packed into the argument array before the call starts, so each call sends
            // the value it was given.
            this.InvokeAsync("GetSystemLog", new object[] {
                        LogType}, this.GetSystemLogOperationCompleted, userState);
        }
        
        private void OnGetSystemLogOperationCompleted(object arg) {
            if ((this.GetSystemLogCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // Wraps the results for GetSystemLogCompleted; when nothing is subscribed, the
                // fetched log is discarded.
                this.GetSystemLogCompleted(this, new GetSystemLogCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// Takes no input; the SupportInformation reply element becomes the return value.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetSystemSupportInformation", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        [return: XmlElementAttribute("SupportInformation")]
        public SupportInformation GetSystemSupportInformation() {
            object[] results = this.Invoke("GetSystemSupportInformation", new object[0]);
            // Cast of the first result to SupportInformation, the element named by the return
            // attribute.
            return ((SupportInformation)(results[0]));
        }
        
        public System.IAsyncResult BeginGetSystemSupportInformation(System.AsyncCallback callback, object asyncState) {
            // Starts the support information request; the reply is read by
            // EndGetSystemSupportInformation.
            return this.BeginInvoke("GetSystemSupportInformation", new object[0], callback, asyncState);
        }
        
        public SupportInformation EndGetSystemSupportInformation(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Same cast as the blocking form, applied to the array EndInvoke yields.
            return ((SupportInformation)(results[0]));
        }
        
        public void GetSystemSupportInformationAsync() {
            this.GetSystemSupportInformationAsync(null);
        }
        
        public void GetSystemSupportInformationAsync(object userState) {
            // Creates the support information callback once and reuses it on later calls.
            if ((this.GetSystemSupportInformationOperationCompleted == null)) {
                this.GetSystemSupportInformationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetSystemSupportInformationOperationCompleted);
            }
            this.InvokeAsync("GetSystemSupportInformation", new object[0], this.GetSystemSupportInformationOperationCompleted, userState);
        }
        
        private void OnGetSystemSupportInformationOperationCompleted(object arg) {
            if ((this.GetSystemSupportInformationCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // Typed arguments carry the results array so handlers read SupportInformation
                // instead of an untyped object.
                this.GetSystemSupportInformationCompleted(this, new GetSystemSupportInformationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// Reads the device's current scope list; the repeated Scopes reply elements become a Scope
        /// array.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetScopes", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        [return: XmlElementAttribute("Scopes")]
        public Scope[] GetScopes() {
            object[] results = this.Invoke("GetScopes", new object[0]);
            // The cast expects the deserialized Scope array in the first result slot.
            return ((Scope[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetScopes(System.AsyncCallback callback, object asyncState) {
            // Asynchronous scope read; pair it with EndGetScopes to obtain the array.
            return this.BeginInvoke("GetScopes", new object[0], callback, asyncState);
        }
        
        public Scope[] EndGetScopes(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Yields the same Scope array the blocking GetScopes would.
            return ((Scope[])(results[0]));
        }
        
        public void GetScopesAsync() {
            this.GetScopesAsync(null);
        }
        
        public void GetScopesAsync(object userState) {
            // Scope read callback: created the first time an asynchronous scope read starts, then
            // reused.
            if ((this.GetScopesOperationCompleted == null)) {
                this.GetScopesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetScopesOperationCompleted);
            }
            this.InvokeAsync("GetScopes", new object[0], this.GetScopesOperationCompleted, userState);
        }
        
        private void OnGetScopesOperationCompleted(object arg) {
            if ((this.GetScopesCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // Scopes reach handlers through GetScopesCompletedEventArgs, built from the raw
                // results.
                this.GetScopesCompleted(this, new GetScopesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// DataType anyURI makes each string go out as an xs:anyURI value in its own Scopes
        /// element. Unlike AddScopes and RemoveScopes, this operation names its elements Scopes, so
        /// the two element names must not be swapped.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/SetScopes", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        public void SetScopes([XmlElementAttribute("Scopes", DataType="anyURI")] string[] Scopes) {
            // Nothing is read back; success is the absence of an exception.
            this.Invoke("SetScopes", new object[] {
                        Scopes});
        }
        
        public System.IAsyncResult BeginSetScopes(string[] Scopes, System.AsyncCallback callback, object asyncState) {
            // Packs the scope strings exactly as the blocking form does.
            return this.BeginInvoke("SetScopes", new object[] {
                        Scopes}, callback, asyncState);
        }
        
        /// <summary>
        /// Only waits and rethrows, since SetScopes returns no value.
        /// </summary>
        public void EndSetScopes(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void SetScopesAsync(string[] Scopes) {
            // Null user state overload for setting scopes.
            this.SetScopesAsync(Scopes, null);
        }
        
        public void SetScopesAsync(string[] Scopes, object userState) {
            if ((this.SetScopesOperationCompleted == null)) {
                // Set scopes callback is built lazily and cached in its field.
                this.SetScopesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetScopesOperationCompleted);
            }
            this.InvokeAsync("SetScopes", new object[] {
                        Scopes}, this.SetScopesOperationCompleted, userState);
        }
        
        private void OnSetScopesOperationCompleted(object arg) {
            if ((this.SetScopesCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // No result payload, so plain AsyncCompletedEventArgs suffices; a handler should
                // check Error to learn whether the scopes were applied.
                this.SetScopesCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// Sends each string as a separate ScopeItem element of type anyURI.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/AddScopes", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        public void AddScopes([XmlElementAttribute("ScopeItem", DataType="anyURI")] string[] ScopeItem) {
            // No reply value is read; a fault surfaces as an exception.
            this.Invoke("AddScopes", new object[] {
                        ScopeItem});
        }
        
        public System.IAsyncResult BeginAddScopes(string[] ScopeItem, System.AsyncCallback callback, object asyncState) {
            // Begin form for adding scopes; only EndAddScopes reveals whether the call failed.
            return this.BeginInvoke("AddScopes", new object[] {
                        ScopeItem}, callback, asyncState);
        }
        
        public void EndAddScopes(System.IAsyncResult asyncResult) {
            // Waits for the add request and surfaces its error; there is no return value.
            this.EndInvoke(asyncResult);
        }
        
        public void AddScopesAsync(string[] ScopeItem) {
            // Passes the items on with a null user state.
            this.AddScopesAsync(ScopeItem, null);
        }
        
        public void AddScopesAsync(string[] ScopeItem, object userState) {
            if ((this.AddScopesOperationCompleted == null)) {
                // The add scopes callback is created on the first asynchronous add and kept.
                this.AddScopesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnAddScopesOperationCompleted);
            }
            this.InvokeAsync("AddScopes", new object[] {
                        ScopeItem}, this.AddScopesOperationCompleted, userState);
        }
        
        private void OnAddScopesOperationCompleted(object arg) {
            if ((this.AddScopesCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // Handlers get only the error, cancellation and state for an add, since no result
                // is returned.
                this.AddScopesCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// A ref parameter: the request sends the given ScopeItem strings, and the reply's
        /// ScopeItem list then replaces the caller's array reference.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/RemoveScopes", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        public void RemoveScopes([XmlElementAttribute("ScopeItem", DataType="anyURI")] ref string[] ScopeItem) {
            // The argument array holds the caller's current array, so the request carries whatever
            // it referenced before the call.
            object[] results = this.Invoke("RemoveScopes", new object[] {
                        ScopeItem});
            // Overwrites the caller's variable with the array the device returned, so the original
            // reference is lost after a successful call; after a fault it stays unchanged because
            // Invoke throws first.
            ScopeItem = ((string[])(results[0]));
        }
        
        public System.IAsyncResult BeginRemoveScopes(string[] ScopeItem, System.AsyncCallback callback, object asyncState) {
            // The Begin form takes a plain array, not a ref, because the reply can only be
            // collected later.
            return this.BeginInvoke("RemoveScopes", new object[] {
                        ScopeItem}, callback, asyncState);
        }
        
        /// <summary>
        /// The device's returned list comes back through the out parameter rather than a return
        /// value.
        /// </summary>
        public void EndRemoveScopes(System.IAsyncResult asyncResult, out string[] ScopeItem) {
            object[] results = this.EndInvoke(asyncResult);
            ScopeItem = ((string[])(results[0]));
        }
        
        public void RemoveScopesAsync(string[] ScopeItem) {
            // Single-argument form; the returned list arrives only through the completion event.
            this.RemoveScopesAsync(ScopeItem, null);
        }
        
        public void RemoveScopesAsync(string[] ScopeItem, object userState) {
            if ((this.RemoveScopesOperationCompleted == null)) {
                this.RemoveScopesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnRemoveScopesOperationCompleted);
            }
            // No ref here; the returned scope list is delivered in the event arguments instead.
            this.InvokeAsync("RemoveScopes", new object[] {
                        ScopeItem}, this.RemoveScopesOperationCompleted, userState);
        }
        
        private void OnRemoveScopesOperationCompleted(object arg) {
            if ((this.RemoveScopesCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // Unlike the other setters, removal has a result, so a typed argument class wraps
                // the results array for handlers.
                this.RemoveScopesCompleted(this, new RemoveScopesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// The reply element is named DiscoveryMode and holds the device's local discovery setting.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetDiscoveryMode", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        [return: XmlElementAttribute("DiscoveryMode")]
        public DiscoveryMode GetDiscoveryMode() {
            object[] results = this.Invoke("GetDiscoveryMode", new object[0]);
            // Casts the first result to DiscoveryMode, the type the return attribute's element is
            // read into.
            return ((DiscoveryMode)(results[0]));
        }
        
        public System.IAsyncResult BeginGetDiscoveryMode(System.AsyncCallback callback, object asyncState) {
            // Begin form; EndGetDiscoveryMode reads the mode.
            return this.BeginInvoke("GetDiscoveryMode", new object[0], callback, asyncState);
        }
        
        public DiscoveryMode EndGetDiscoveryMode(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Same cast as the synchronous read.
            return ((DiscoveryMode)(results[0]));
        }
        
        public void GetDiscoveryModeAsync() {
            this.GetDiscoveryModeAsync(null);
        }
        
        public void GetDiscoveryModeAsync(object userState) {
            // Discovery mode read callback, lazily created once.
            if ((this.GetDiscoveryModeOperationCompleted == null)) {
                this.GetDiscoveryModeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetDiscoveryModeOperationCompleted);
            }
            this.InvokeAsync("GetDiscoveryMode", new object[0], this.GetDiscoveryModeOperationCompleted, userState);
        }
        
        private void OnGetDiscoveryModeOperationCompleted(object arg) {
            if ((this.GetDiscoveryModeCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // Handlers receive the mode inside GetDiscoveryModeCompletedEventArgs.
                this.GetDiscoveryModeCompleted(this, new GetDiscoveryModeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// The parameter shares its name with its type, DiscoveryMode; the name also becomes the
        /// request element name.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/SetDiscoveryMode", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        public void SetDiscoveryMode(DiscoveryMode DiscoveryMode) {
            // The mode goes out as the single request element; nothing is read back.
            this.Invoke("SetDiscoveryMode", new object[] {
                        DiscoveryMode});
        }
        
        public System.IAsyncResult BeginSetDiscoveryMode(DiscoveryMode DiscoveryMode, System.AsyncCallback callback, object asyncState) {
            // Same one-slot argument array as the blocking form.
            return this.BeginInvoke("SetDiscoveryMode", new object[] {
                        DiscoveryMode}, callback, asyncState);
        }
        
        public void EndSetDiscoveryMode(System.IAsyncResult asyncResult) {
            // Only completes the call and rethrows any error.
            this.EndInvoke(asyncResult);
        }
        
        public void SetDiscoveryModeAsync(DiscoveryMode DiscoveryMode) {
            // Null user state overload.
            this.SetDiscoveryModeAsync(DiscoveryMode, null);
        }
        
        public void SetDiscoveryModeAsync(DiscoveryMode DiscoveryMode, object userState) {
            // Set discovery mode callback is created on first use.
            if ((this.SetDiscoveryModeOperationCompleted == null)) {
                this.SetDiscoveryModeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetDiscoveryModeOperationCompleted);
            }
            this.InvokeAsync("SetDiscoveryMode", new object[] {
                        DiscoveryMode}, this.SetDiscoveryModeOperationCompleted, userState);
        }
        
        private void OnSetDiscoveryModeOperationCompleted(object arg) {
            if ((this.SetDiscoveryModeCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // No value is returned, so handlers see only the error, cancellation and state.
                this.SetDiscoveryModeCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// Uses the same DiscoveryMode type as GetDiscoveryMode but reads the reply element
        /// RemoteDiscoveryMode, so the two settings stay distinct in the message even though their
        /// C# type is the same.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetRemoteDiscoveryMode", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        [return: XmlElementAttribute("RemoteDiscoveryMode")]
        public DiscoveryMode GetRemoteDiscoveryMode() {
            object[] results = this.Invoke("GetRemoteDiscoveryMode", new object[0]);
            // Casts the first result to DiscoveryMode, the value read from the RemoteDiscoveryMode
            // element.
            return ((DiscoveryMode)(results[0]));
        }
        
        public System.IAsyncResult BeginGetRemoteDiscoveryMode(System.AsyncCallback callback, object asyncState) {
            // Starts the remote mode read; finish it with EndGetRemoteDiscoveryMode.
            return this.BeginInvoke("GetRemoteDiscoveryMode", new object[0], callback, asyncState);
        }
        
        public DiscoveryMode EndGetRemoteDiscoveryMode(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Mirrors the blocking form's cast.
            return ((DiscoveryMode)(results[0]));
        }
        
        public void GetRemoteDiscoveryModeAsync() {
            this.GetRemoteDiscoveryModeAsync(null);
        }
        
        public void GetRemoteDiscoveryModeAsync(object userState) {
            // Remote mode read callback, built once.
            if ((this.GetRemoteDiscoveryModeOperationCompleted == null)) {
                this.GetRemoteDiscoveryModeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetRemoteDiscoveryModeOperationCompleted);
            }
            this.InvokeAsync("GetRemoteDiscoveryMode", new object[0], this.GetRemoteDiscoveryModeOperationCompleted, userState);
        }
        
        private void OnGetRemoteDiscoveryModeOperationCompleted(object arg) {
            if ((this.GetRemoteDiscoveryModeCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // Wraps the results so handlers read the remote mode in typed form.
                this.GetRemoteDiscoveryModeCompleted(this, new GetRemoteDiscoveryModeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// The parameter name RemoteDiscoveryMode sets the request element name, which keeps this
        /// request apart from SetDiscoveryMode even though both send a DiscoveryMode value.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/SetRemoteDiscoveryMode", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        public void SetRemoteDiscoveryMode(DiscoveryMode RemoteDiscoveryMode) {
            // One-slot argument array; no reply value is read.
            this.Invoke("SetRemoteDiscoveryMode", new object[] {
                        RemoteDiscoveryMode});
        }
        
        public System.IAsyncResult BeginSetRemoteDiscoveryMode(DiscoveryMode RemoteDiscoveryMode, System.AsyncCallback callback, object asyncState) {
            // Packs the remote mode just as the blocking call does.
            return this.BeginInvoke("SetRemoteDiscoveryMode", new object[] {
                        RemoteDiscoveryMode}, callback, asyncState);
        }
        
        public void EndSetRemoteDiscoveryMode(System.IAsyncResult asyncResult) {
            // Waits and surfaces any error; there is no result.
            this.EndInvoke(asyncResult);
        }
        
        public void SetRemoteDiscoveryModeAsync(DiscoveryMode RemoteDiscoveryMode) {
            // Passes a null user state to the full overload.
            this.SetRemoteDiscoveryModeAsync(RemoteDiscoveryMode, null);
        }
        
        public void SetRemoteDiscoveryModeAsync(DiscoveryMode RemoteDiscoveryMode, object userState) {
            // Remote mode setter callback, created lazily.
            if ((this.SetRemoteDiscoveryModeOperationCompleted == null)) {
                this.SetRemoteDiscoveryModeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetRemoteDiscoveryModeOperationCompleted);
            }
            this.InvokeAsync("SetRemoteDiscoveryMode", new object[] {
                        RemoteDiscoveryMode}, this.SetRemoteDiscoveryModeOperationCompleted, userState);
        }
        
        private void OnSetRemoteDiscoveryModeOperationCompleted(object arg) {
            if ((this.SetRemoteDiscoveryModeCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // Plain completion arguments, since the setter returns nothing.
                this.SetRemoteDiscoveryModeCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// Each returned DPAddress element becomes one NetworkHost in the array.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetDPAddresses", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        [return: XmlElementAttribute("DPAddress")]
        public NetworkHost[] GetDPAddresses() {
            object[] results = this.Invoke("GetDPAddresses", new object[0]);
            // The cast takes the whole NetworkHost array from the first result slot.
            return ((NetworkHost[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetDPAddresses(System.AsyncCallback callback, object asyncState) {
            // Begin form; the addresses come from EndGetDPAddresses.
            return this.BeginInvoke("GetDPAddresses", new object[0], callback, asyncState);
        }
        
        public NetworkHost[] EndGetDPAddresses(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Same array cast as the blocking read.
            return ((NetworkHost[])(results[0]));
        }
        
        public void GetDPAddressesAsync() {
            this.GetDPAddressesAsync(null);
        }
        
        public void GetDPAddressesAsync(object userState) {
            // DP address read callback, created on first use.
            if ((this.GetDPAddressesOperationCompleted == null)) {
                this.GetDPAddressesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetDPAddressesOperationCompleted);
            }
            this.InvokeAsync("GetDPAddresses", new object[0], this.GetDPAddressesOperationCompleted, userState);
        }
        
        private void OnGetDPAddressesOperationCompleted(object arg) {
            if ((this.GetDPAddressesCompleted != null)) {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // Addresses reach handlers inside GetDPAddressesCompletedEventArgs.
                this.GetDPAddressesCompleted(this, new GetDPAddressesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// Each NetworkHost goes out as a sibling DPAddress element with no wrapper, the same
        /// element name the getter reads.
        /// </summary>
        [SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/SetDPAddresses", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)] 
        public void SetDPAddresses([XmlElementAttribute("DPAddress")] NetworkHost[] DPAddress) {
            // The one-slot argument array carries the whole host array; nothing is read back, and
            // a fault throws.
            this.Invoke("SetDPAddresses", new object[] {
                        DPAddress});
        }
    }
}
