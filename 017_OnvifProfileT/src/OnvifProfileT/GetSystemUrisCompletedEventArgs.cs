namespace OnvifProfileT {
    using System;
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class GetSystemUrisCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        public GetSystemUrisCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public SystemLogUri[] Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((SystemLogUri[])(this.results[0]));
            }
        }
        
        public string SupportInfoUri {
            get {
                this.RaiseExceptionIfNecessary();
                return ((string)(this.results[1]));
            }
        }
        
        public string SystemBackupUri {
            get {
                this.RaiseExceptionIfNecessary();
                return ((string)(this.results[2]));
            }
        }
        
        public GetSystemUrisResponseExtension Extension {
            get {
                this.RaiseExceptionIfNecessary();
                return ((GetSystemUrisResponseExtension)(this.results[3]));
            }
        }
    }
}
