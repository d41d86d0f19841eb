#pragma warning disable 1591

namespace OnvifProfileS {
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    using System.ComponentModel;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="MediaBinding", Namespace="http://www.onvif.org/ver10/media/wsdl")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(ConfigurationEntity))]
    public partial class MediaBinding : cOnvifClientProtocol {
        
        private System.Threading.SendOrPostCallback GetVideoSourcesOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioSourcesOperationCompleted;
        
        private System.Threading.SendOrPostCallback CreateProfileOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetProfileOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetProfilesOperationCompleted;
        
        private System.Threading.SendOrPostCallback AddVideoEncoderConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback RemoveVideoEncoderConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback AddVideoSourceConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback RemoveVideoSourceConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback AddAudioEncoderConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback RemoveAudioEncoderConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback AddAudioSourceConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback RemoveAudioSourceConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback AddPTZConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback RemovePTZConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback AddVideoAnalyticsConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback RemoveVideoAnalyticsConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback AddMetadataConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback RemoveMetadataConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback DeleteProfileOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVideoSourceConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVideoEncoderConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioSourceConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioEncoderConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVideoAnalyticsConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetMetadataConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVideoSourceConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVideoEncoderConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioSourceConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioEncoderConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVideoAnalyticsConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetMetadataConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCompatibleVideoEncoderConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCompatibleVideoSourceConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCompatibleAudioEncoderConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCompatibleAudioSourceConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCompatibleVideoAnalyticsConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCompatibleMetadataConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetVideoSourceConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetVideoEncoderConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetAudioSourceConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetAudioEncoderConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetVideoAnalyticsConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetMetadataConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVideoSourceConfigurationOptionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVideoEncoderConfigurationOptionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioSourceConfigurationOptionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioEncoderConfigurationOptionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetMetadataConfigurationOptionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetGuaranteedNumberOfVideoEncoderInstancesOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetStreamUriOperationCompleted;
        
        private System.Threading.SendOrPostCallback StartMulticastStreamingOperationCompleted;
        
        private System.Threading.SendOrPostCallback StopMulticastStreamingOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetSynchronizationPointOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetSnapshotUriOperationCompleted;
        
        /// <remarks/>
        public MediaBinding() {
            base.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12;
        }

        /// <remarks/>
        public event GetVideoSourcesCompletedEventHandler GetVideoSourcesCompleted;
        
        /// <remarks/>
        public event GetAudioSourcesCompletedEventHandler GetAudioSourcesCompleted;
        
        /// <remarks/>
        public event CreateProfileCompletedEventHandler CreateProfileCompleted;
        
        /// <remarks/>
        public event GetProfileCompletedEventHandler GetProfileCompleted;
        
        /// <remarks/>
        public event GetProfilesCompletedEventHandler GetProfilesCompleted;
        
        /// <remarks/>
        public event AddVideoEncoderConfigurationCompletedEventHandler AddVideoEncoderConfigurationCompleted;
        
        /// <remarks/>
        public event RemoveVideoEncoderConfigurationCompletedEventHandler RemoveVideoEncoderConfigurationCompleted;
        
        /// <remarks/>
        public event AddVideoSourceConfigurationCompletedEventHandler AddVideoSourceConfigurationCompleted;
        
        /// <remarks/>
        public event RemoveVideoSourceConfigurationCompletedEventHandler RemoveVideoSourceConfigurationCompleted;
        
        /// <remarks/>
        public event AddAudioEncoderConfigurationCompletedEventHandler AddAudioEncoderConfigurationCompleted;
        
        /// <remarks/>
        public event RemoveAudioEncoderConfigurationCompletedEventHandler RemoveAudioEncoderConfigurationCompleted;
        
        /// <remarks/>
        public event AddAudioSourceConfigurationCompletedEventHandler AddAudioSourceConfigurationCompleted;
        
        /// <remarks/>
        public event RemoveAudioSourceConfigurationCompletedEventHandler RemoveAudioSourceConfigurationCompleted;
        
        /// <remarks/>
        public event AddPTZConfigurationCompletedEventHandler AddPTZConfigurationCompleted;
        
        /// <remarks/>
        public event RemovePTZConfigurationCompletedEventHandler RemovePTZConfigurationCompleted;
        
        /// <remarks/>
        public event AddVideoAnalyticsConfigurationCompletedEventHandler AddVideoAnalyticsConfigurationCompleted;
        
        /// <remarks/>
        public event RemoveVideoAnalyticsConfigurationCompletedEventHandler RemoveVideoAnalyticsConfigurationCompleted;
        
        /// <remarks/>
        public event AddMetadataConfigurationCompletedEventHandler AddMetadataConfigurationCompleted;
    }
}

#pragma warning restore 1591
