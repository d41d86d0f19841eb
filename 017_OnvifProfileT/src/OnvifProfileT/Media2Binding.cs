namespace OnvifProfileT {
    using System.Xml.Serialization;
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System;
    using System.ComponentModel;
    using Microsoft.Web.Services3;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="Media2Binding", Namespace="http://www.onvif.org/ver20/media/wsdl")]
    public class Media2Binding : cOnvifClientProtocol {
        
        private System.Threading.SendOrPostCallback GetServiceCapabilitiesOperationCompleted;
        
        private System.Threading.SendOrPostCallback CreateProfileOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetProfilesOperationCompleted;
        
        private System.Threading.SendOrPostCallback AddConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback RemoveConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback DeleteProfileOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVideoSourceConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVideoEncoderConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioSourceConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioEncoderConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAnalyticsConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetMetadataConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioOutputConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioDecoderConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetVideoSourceConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetVideoEncoderConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetAudioSourceConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetAudioEncoderConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetMetadataConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetAudioOutputConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetAudioDecoderConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVideoSourceConfigurationOptionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVideoEncoderConfigurationOptionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioSourceConfigurationOptionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioEncoderConfigurationOptionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetMetadataConfigurationOptionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioOutputConfigurationOptionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAudioDecoderConfigurationOptionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVideoEncoderInstancesOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetStreamUriOperationCompleted;
        
        private System.Threading.SendOrPostCallback StartMulticastStreamingOperationCompleted;
        
        private System.Threading.SendOrPostCallback StopMulticastStreamingOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetSynchronizationPointOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetSnapshotUriOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVideoSourceModesOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetVideoSourceModeOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetOSDsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetOSDOptionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetOSDOperationCompleted;
        
        private System.Threading.SendOrPostCallback CreateOSDOperationCompleted;
        
        private System.Threading.SendOrPostCallback DeleteOSDOperationCompleted;
        private GetServiceCapabilitiesCompletedEventHandler1 getServiceCapabilitiesCompleted;
        private CreateProfileCompletedEventHandler createProfileCompleted;
        private GetProfilesCompletedEventHandler getProfilesCompleted;
        private AddConfigurationCompletedEventHandler addConfigurationCompleted;
        private RemoveConfigurationCompletedEventHandler removeConfigurationCompleted;
        private DeleteProfileCompletedEventHandler deleteProfileCompleted;
        private GetVideoSourceConfigurationsCompletedEventHandler getVideoSourceConfigurationsCompleted;
        private GetVideoEncoderConfigurationsCompletedEventHandler getVideoEncoderConfigurationsCompleted;
        private GetAudioSourceConfigurationsCompletedEventHandler getAudioSourceConfigurationsCompleted;
        private GetAudioEncoderConfigurationsCompletedEventHandler getAudioEncoderConfigurationsCompleted;
        private GetAnalyticsConfigurationsCompletedEventHandler getAnalyticsConfigurationsCompleted;
        private GetMetadataConfigurationsCompletedEventHandler getMetadataConfigurationsCompleted;
        private GetAudioOutputConfigurationsCompletedEventHandler getAudioOutputConfigurationsCompleted;
        private GetAudioDecoderConfigurationsCompletedEventHandler getAudioDecoderConfigurationsCompleted;
        private SetVideoSourceConfigurationCompletedEventHandler setVideoSourceConfigurationCompleted;
        private SetVideoEncoderConfigurationCompletedEventHandler setVideoEncoderConfigurationCompleted;
        private SetAudioSourceConfigurationCompletedEventHandler setAudioSourceConfigurationCompleted;
        private SetAudioEncoderConfigurationCompletedEventHandler setAudioEncoderConfigurationCompleted;
        private SetMetadataConfigurationCompletedEventHandler setMetadataConfigurationCompleted;
        private SetAudioOutputConfigurationCompletedEventHandler setAudioOutputConfigurationCompleted;
        private SetAudioDecoderConfigurationCompletedEventHandler setAudioDecoderConfigurationCompleted;
        private GetVideoSourceConfigurationOptionsCompletedEventHandler getVideoSourceConfigurationOptionsCompleted;
        private GetVideoEncoderConfigurationOptionsCompletedEventHandler getVideoEncoderConfigurationOptionsCompleted;
        private GetAudioSourceConfigurationOptionsCompletedEventHandler getAudioSourceConfigurationOptionsCompleted;
        private GetAudioEncoderConfigurationOptionsCompletedEventHandler getAudioEncoderConfigurationOptionsCompleted;
        private GetMetadataConfigurationOptionsCompletedEventHandler getMetadataConfigurationOptionsCompleted;
        private GetAudioOutputConfigurationOptionsCompletedEventHandler getAudioOutputConfigurationOptionsCompleted;
        private GetAudioDecoderConfigurationOptionsCompletedEventHandler getAudioDecoderConfigurationOptionsCompleted;
        private GetVideoEncoderInstancesCompletedEventHandler getVideoEncoderInstancesCompleted;
        private GetStreamUriCompletedEventHandler getStreamUriCompleted;
        private StartMulticastStreamingCompletedEventHandler startMulticastStreamingCompleted;
        private StopMulticastStreamingCompletedEventHandler stopMulticastStreamingCompleted;
        private SetSynchronizationPointCompletedEventHandler setSynchronizationPointCompleted;
        private GetSnapshotUriCompletedEventHandler getSnapshotUriCompleted;
        private GetVideoSourceModesCompletedEventHandler getVideoSourceModesCompleted;
        private SetVideoSourceModeCompletedEventHandler setVideoSourceModeCompleted;
        private GetOSDsCompletedEventHandler getOSDsCompleted;
        private GetOSDOptionsCompletedEventHandler getOSDOptionsCompleted;
        private SetOSDCompletedEventHandler setOSDCompleted;
        private CreateOSDCompletedEventHandler createOSDCompleted;
        private DeleteOSDCompletedEventHandler deleteOSDCompleted;
        
        public Media2Binding() {
            this.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12;
        }
        
        public event GetServiceCapabilitiesCompletedEventHandler1 GetServiceCapabilitiesCompleted {
            add {
                GetServiceCapabilitiesCompletedEventHandler1 eh = getServiceCapabilitiesCompleted;
                GetServiceCapabilitiesCompletedEventHandler1 x;
                do {
                    x = eh;
                    GetServiceCapabilitiesCompletedEventHandler1 y = (GetServiceCapabilitiesCompletedEventHandler1)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetServiceCapabilitiesCompletedEventHandler1>(ref getServiceCapabilitiesCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetServiceCapabilitiesCompletedEventHandler1 eh = getServiceCapabilitiesCompleted;
                GetServiceCapabilitiesCompletedEventHandler1 x;
                do {
                    x = eh;
                    GetServiceCapabilitiesCompletedEventHandler1 y = (GetServiceCapabilitiesCompletedEventHandler1)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetServiceCapabilitiesCompletedEventHandler1>(ref getServiceCapabilitiesCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event CreateProfileCompletedEventHandler CreateProfileCompleted {
            add {
                CreateProfileCompletedEventHandler eh = createProfileCompleted;
                CreateProfileCompletedEventHandler x;
                do {
                    x = eh;
                    CreateProfileCompletedEventHandler y = (CreateProfileCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<CreateProfileCompletedEventHandler>(ref createProfileCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                CreateProfileCompletedEventHandler eh = createProfileCompleted;
                CreateProfileCompletedEventHandler x;
                do {
                    x = eh;
                    CreateProfileCompletedEventHandler y = (CreateProfileCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<CreateProfileCompletedEventHandler>(ref createProfileCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetProfilesCompletedEventHandler GetProfilesCompleted {
            add {
                GetProfilesCompletedEventHandler eh = getProfilesCompleted;
                GetProfilesCompletedEventHandler x;
                do {
                    x = eh;
                    GetProfilesCompletedEventHandler y = (GetProfilesCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetProfilesCompletedEventHandler>(ref getProfilesCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetProfilesCompletedEventHandler eh = getProfilesCompleted;
                GetProfilesCompletedEventHandler x;
                do {
                    x = eh;
                    GetProfilesCompletedEventHandler y = (GetProfilesCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetProfilesCompletedEventHandler>(ref getProfilesCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event AddConfigurationCompletedEventHandler AddConfigurationCompleted {
            add {
                AddConfigurationCompletedEventHandler eh = addConfigurationCompleted;
                AddConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    AddConfigurationCompletedEventHandler y = (AddConfigurationCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<AddConfigurationCompletedEventHandler>(ref addConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                AddConfigurationCompletedEventHandler eh = addConfigurationCompleted;
                AddConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    AddConfigurationCompletedEventHandler y = (AddConfigurationCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<AddConfigurationCompletedEventHandler>(ref addConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event RemoveConfigurationCompletedEventHandler RemoveConfigurationCompleted {
            add {
                RemoveConfigurationCompletedEventHandler eh = removeConfigurationCompleted;
                RemoveConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    RemoveConfigurationCompletedEventHandler y = (RemoveConfigurationCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<RemoveConfigurationCompletedEventHandler>(ref removeConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                RemoveConfigurationCompletedEventHandler eh = removeConfigurationCompleted;
                RemoveConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    RemoveConfigurationCompletedEventHandler y = (RemoveConfigurationCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<RemoveConfigurationCompletedEventHandler>(ref removeConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event DeleteProfileCompletedEventHandler DeleteProfileCompleted {
            add {
                DeleteProfileCompletedEventHandler eh = deleteProfileCompleted;
                DeleteProfileCompletedEventHandler x;
                do {
                    x = eh;
                    DeleteProfileCompletedEventHandler y = (DeleteProfileCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<DeleteProfileCompletedEventHandler>(ref deleteProfileCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                DeleteProfileCompletedEventHandler eh = deleteProfileCompleted;
                DeleteProfileCompletedEventHandler x;
                do {
                    x = eh;
                    DeleteProfileCompletedEventHandler y = (DeleteProfileCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<DeleteProfileCompletedEventHandler>(ref deleteProfileCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetVideoSourceConfigurationsCompletedEventHandler GetVideoSourceConfigurationsCompleted {
            add {
                GetVideoSourceConfigurationsCompletedEventHandler eh = getVideoSourceConfigurationsCompleted;
                GetVideoSourceConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetVideoSourceConfigurationsCompletedEventHandler y = (GetVideoSourceConfigurationsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetVideoSourceConfigurationsCompletedEventHandler>(ref getVideoSourceConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetVideoSourceConfigurationsCompletedEventHandler eh = getVideoSourceConfigurationsCompleted;
                GetVideoSourceConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetVideoSourceConfigurationsCompletedEventHandler y = (GetVideoSourceConfigurationsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetVideoSourceConfigurationsCompletedEventHandler>(ref getVideoSourceConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetVideoEncoderConfigurationsCompletedEventHandler GetVideoEncoderConfigurationsCompleted {
            add {
                GetVideoEncoderConfigurationsCompletedEventHandler eh = getVideoEncoderConfigurationsCompleted;
                GetVideoEncoderConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetVideoEncoderConfigurationsCompletedEventHandler y = (GetVideoEncoderConfigurationsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetVideoEncoderConfigurationsCompletedEventHandler>(ref getVideoEncoderConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetVideoEncoderConfigurationsCompletedEventHandler eh = getVideoEncoderConfigurationsCompleted;
                GetVideoEncoderConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetVideoEncoderConfigurationsCompletedEventHandler y = (GetVideoEncoderConfigurationsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetVideoEncoderConfigurationsCompletedEventHandler>(ref getVideoEncoderConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetAudioSourceConfigurationsCompletedEventHandler GetAudioSourceConfigurationsCompleted {
            add {
                GetAudioSourceConfigurationsCompletedEventHandler eh = getAudioSourceConfigurationsCompleted;
                GetAudioSourceConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioSourceConfigurationsCompletedEventHandler y = (GetAudioSourceConfigurationsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioSourceConfigurationsCompletedEventHandler>(ref getAudioSourceConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetAudioSourceConfigurationsCompletedEventHandler eh = getAudioSourceConfigurationsCompleted;
                GetAudioSourceConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioSourceConfigurationsCompletedEventHandler y = (GetAudioSourceConfigurationsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioSourceConfigurationsCompletedEventHandler>(ref getAudioSourceConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetAudioEncoderConfigurationsCompletedEventHandler GetAudioEncoderConfigurationsCompleted {
            add {
                GetAudioEncoderConfigurationsCompletedEventHandler eh = getAudioEncoderConfigurationsCompleted;
                GetAudioEncoderConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioEncoderConfigurationsCompletedEventHandler y = (GetAudioEncoderConfigurationsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioEncoderConfigurationsCompletedEventHandler>(ref getAudioEncoderConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetAudioEncoderConfigurationsCompletedEventHandler eh = getAudioEncoderConfigurationsCompleted;
                GetAudioEncoderConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioEncoderConfigurationsCompletedEventHandler y = (GetAudioEncoderConfigurationsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioEncoderConfigurationsCompletedEventHandler>(ref getAudioEncoderConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetAnalyticsConfigurationsCompletedEventHandler GetAnalyticsConfigurationsCompleted {
            add {
                GetAnalyticsConfigurationsCompletedEventHandler eh = getAnalyticsConfigurationsCompleted;
                GetAnalyticsConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAnalyticsConfigurationsCompletedEventHandler y = (GetAnalyticsConfigurationsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAnalyticsConfigurationsCompletedEventHandler>(ref getAnalyticsConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetAnalyticsConfigurationsCompletedEventHandler eh = getAnalyticsConfigurationsCompleted;
                GetAnalyticsConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAnalyticsConfigurationsCompletedEventHandler y = (GetAnalyticsConfigurationsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAnalyticsConfigurationsCompletedEventHandler>(ref getAnalyticsConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetMetadataConfigurationsCompletedEventHandler GetMetadataConfigurationsCompleted {
            add {
                GetMetadataConfigurationsCompletedEventHandler eh = getMetadataConfigurationsCompleted;
                GetMetadataConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetMetadataConfigurationsCompletedEventHandler y = (GetMetadataConfigurationsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetMetadataConfigurationsCompletedEventHandler>(ref getMetadataConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetMetadataConfigurationsCompletedEventHandler eh = getMetadataConfigurationsCompleted;
                GetMetadataConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetMetadataConfigurationsCompletedEventHandler y = (GetMetadataConfigurationsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetMetadataConfigurationsCompletedEventHandler>(ref getMetadataConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetAudioOutputConfigurationsCompletedEventHandler GetAudioOutputConfigurationsCompleted {
            add {
                GetAudioOutputConfigurationsCompletedEventHandler eh = getAudioOutputConfigurationsCompleted;
                GetAudioOutputConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioOutputConfigurationsCompletedEventHandler y = (GetAudioOutputConfigurationsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioOutputConfigurationsCompletedEventHandler>(ref getAudioOutputConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetAudioOutputConfigurationsCompletedEventHandler eh = getAudioOutputConfigurationsCompleted;
                GetAudioOutputConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioOutputConfigurationsCompletedEventHandler y = (GetAudioOutputConfigurationsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioOutputConfigurationsCompletedEventHandler>(ref getAudioOutputConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetAudioDecoderConfigurationsCompletedEventHandler GetAudioDecoderConfigurationsCompleted {
            add {
                GetAudioDecoderConfigurationsCompletedEventHandler eh = getAudioDecoderConfigurationsCompleted;
                GetAudioDecoderConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioDecoderConfigurationsCompletedEventHandler y = (GetAudioDecoderConfigurationsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioDecoderConfigurationsCompletedEventHandler>(ref getAudioDecoderConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetAudioDecoderConfigurationsCompletedEventHandler eh = getAudioDecoderConfigurationsCompleted;
                GetAudioDecoderConfigurationsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioDecoderConfigurationsCompletedEventHandler y = (GetAudioDecoderConfigurationsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioDecoderConfigurationsCompletedEventHandler>(ref getAudioDecoderConfigurationsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event SetVideoSourceConfigurationCompletedEventHandler SetVideoSourceConfigurationCompleted {
            add {
                SetVideoSourceConfigurationCompletedEventHandler eh = setVideoSourceConfigurationCompleted;
                SetVideoSourceConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    SetVideoSourceConfigurationCompletedEventHandler y = (SetVideoSourceConfigurationCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetVideoSourceConfigurationCompletedEventHandler>(ref setVideoSourceConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                SetVideoSourceConfigurationCompletedEventHandler eh = setVideoSourceConfigurationCompleted;
                SetVideoSourceConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    SetVideoSourceConfigurationCompletedEventHandler y = (SetVideoSourceConfigurationCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetVideoSourceConfigurationCompletedEventHandler>(ref setVideoSourceConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event SetVideoEncoderConfigurationCompletedEventHandler SetVideoEncoderConfigurationCompleted {
            add {
                SetVideoEncoderConfigurationCompletedEventHandler eh = setVideoEncoderConfigurationCompleted;
                SetVideoEncoderConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    SetVideoEncoderConfigurationCompletedEventHandler y = (SetVideoEncoderConfigurationCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetVideoEncoderConfigurationCompletedEventHandler>(ref setVideoEncoderConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                SetVideoEncoderConfigurationCompletedEventHandler eh = setVideoEncoderConfigurationCompleted;
                SetVideoEncoderConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    SetVideoEncoderConfigurationCompletedEventHandler y = (SetVideoEncoderConfigurationCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetVideoEncoderConfigurationCompletedEventHandler>(ref setVideoEncoderConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event SetAudioSourceConfigurationCompletedEventHandler SetAudioSourceConfigurationCompleted {
            add {
                SetAudioSourceConfigurationCompletedEventHandler eh = setAudioSourceConfigurationCompleted;
                SetAudioSourceConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    SetAudioSourceConfigurationCompletedEventHandler y = (SetAudioSourceConfigurationCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetAudioSourceConfigurationCompletedEventHandler>(ref setAudioSourceConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                SetAudioSourceConfigurationCompletedEventHandler eh = setAudioSourceConfigurationCompleted;
                SetAudioSourceConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    SetAudioSourceConfigurationCompletedEventHandler y = (SetAudioSourceConfigurationCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetAudioSourceConfigurationCompletedEventHandler>(ref setAudioSourceConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event SetAudioEncoderConfigurationCompletedEventHandler SetAudioEncoderConfigurationCompleted {
            add {
                SetAudioEncoderConfigurationCompletedEventHandler eh = setAudioEncoderConfigurationCompleted;
                SetAudioEncoderConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    SetAudioEncoderConfigurationCompletedEventHandler y = (SetAudioEncoderConfigurationCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetAudioEncoderConfigurationCompletedEventHandler>(ref setAudioEncoderConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                SetAudioEncoderConfigurationCompletedEventHandler eh = setAudioEncoderConfigurationCompleted;
                SetAudioEncoderConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    SetAudioEncoderConfigurationCompletedEventHandler y = (SetAudioEncoderConfigurationCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetAudioEncoderConfigurationCompletedEventHandler>(ref setAudioEncoderConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event SetMetadataConfigurationCompletedEventHandler SetMetadataConfigurationCompleted {
            add {
                SetMetadataConfigurationCompletedEventHandler eh = setMetadataConfigurationCompleted;
                SetMetadataConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    SetMetadataConfigurationCompletedEventHandler y = (SetMetadataConfigurationCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetMetadataConfigurationCompletedEventHandler>(ref setMetadataConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                SetMetadataConfigurationCompletedEventHandler eh = setMetadataConfigurationCompleted;
                SetMetadataConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    SetMetadataConfigurationCompletedEventHandler y = (SetMetadataConfigurationCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetMetadataConfigurationCompletedEventHandler>(ref setMetadataConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event SetAudioOutputConfigurationCompletedEventHandler SetAudioOutputConfigurationCompleted {
            add {
                SetAudioOutputConfigurationCompletedEventHandler eh = setAudioOutputConfigurationCompleted;
                SetAudioOutputConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    SetAudioOutputConfigurationCompletedEventHandler y = (SetAudioOutputConfigurationCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetAudioOutputConfigurationCompletedEventHandler>(ref setAudioOutputConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                SetAudioOutputConfigurationCompletedEventHandler eh = setAudioOutputConfigurationCompleted;
                SetAudioOutputConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    SetAudioOutputConfigurationCompletedEventHandler y = (SetAudioOutputConfigurationCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetAudioOutputConfigurationCompletedEventHandler>(ref setAudioOutputConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event SetAudioDecoderConfigurationCompletedEventHandler SetAudioDecoderConfigurationCompleted {
            add {
                SetAudioDecoderConfigurationCompletedEventHandler eh = setAudioDecoderConfigurationCompleted;
                SetAudioDecoderConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    SetAudioDecoderConfigurationCompletedEventHandler y = (SetAudioDecoderConfigurationCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetAudioDecoderConfigurationCompletedEventHandler>(ref setAudioDecoderConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                SetAudioDecoderConfigurationCompletedEventHandler eh = setAudioDecoderConfigurationCompleted;
                SetAudioDecoderConfigurationCompletedEventHandler x;
                do {
                    x = eh;
                    SetAudioDecoderConfigurationCompletedEventHandler y = (SetAudioDecoderConfigurationCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetAudioDecoderConfigurationCompletedEventHandler>(ref setAudioDecoderConfigurationCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetVideoSourceConfigurationOptionsCompletedEventHandler GetVideoSourceConfigurationOptionsCompleted {
            add {
                GetVideoSourceConfigurationOptionsCompletedEventHandler eh = getVideoSourceConfigurationOptionsCompleted;
                GetVideoSourceConfigurationOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetVideoSourceConfigurationOptionsCompletedEventHandler y = (GetVideoSourceConfigurationOptionsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetVideoSourceConfigurationOptionsCompletedEventHandler>(ref getVideoSourceConfigurationOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetVideoSourceConfigurationOptionsCompletedEventHandler eh = getVideoSourceConfigurationOptionsCompleted;
                GetVideoSourceConfigurationOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetVideoSourceConfigurationOptionsCompletedEventHandler y = (GetVideoSourceConfigurationOptionsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetVideoSourceConfigurationOptionsCompletedEventHandler>(ref getVideoSourceConfigurationOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetVideoEncoderConfigurationOptionsCompletedEventHandler GetVideoEncoderConfigurationOptionsCompleted {
            add {
                GetVideoEncoderConfigurationOptionsCompletedEventHandler eh = getVideoEncoderConfigurationOptionsCompleted;
                GetVideoEncoderConfigurationOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetVideoEncoderConfigurationOptionsCompletedEventHandler y = (GetVideoEncoderConfigurationOptionsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetVideoEncoderConfigurationOptionsCompletedEventHandler>(ref getVideoEncoderConfigurationOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetVideoEncoderConfigurationOptionsCompletedEventHandler eh = getVideoEncoderConfigurationOptionsCompleted;
                GetVideoEncoderConfigurationOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetVideoEncoderConfigurationOptionsCompletedEventHandler y = (GetVideoEncoderConfigurationOptionsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetVideoEncoderConfigurationOptionsCompletedEventHandler>(ref getVideoEncoderConfigurationOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetAudioSourceConfigurationOptionsCompletedEventHandler GetAudioSourceConfigurationOptionsCompleted {
            add {
                GetAudioSourceConfigurationOptionsCompletedEventHandler eh = getAudioSourceConfigurationOptionsCompleted;
                GetAudioSourceConfigurationOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioSourceConfigurationOptionsCompletedEventHandler y = (GetAudioSourceConfigurationOptionsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioSourceConfigurationOptionsCompletedEventHandler>(ref getAudioSourceConfigurationOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetAudioSourceConfigurationOptionsCompletedEventHandler eh = getAudioSourceConfigurationOptionsCompleted;
                GetAudioSourceConfigurationOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioSourceConfigurationOptionsCompletedEventHandler y = (GetAudioSourceConfigurationOptionsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioSourceConfigurationOptionsCompletedEventHandler>(ref getAudioSourceConfigurationOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetAudioEncoderConfigurationOptionsCompletedEventHandler GetAudioEncoderConfigurationOptionsCompleted {
            add {
                GetAudioEncoderConfigurationOptionsCompletedEventHandler eh = getAudioEncoderConfigurationOptionsCompleted;
                GetAudioEncoderConfigurationOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioEncoderConfigurationOptionsCompletedEventHandler y = (GetAudioEncoderConfigurationOptionsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioEncoderConfigurationOptionsCompletedEventHandler>(ref getAudioEncoderConfigurationOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetAudioEncoderConfigurationOptionsCompletedEventHandler eh = getAudioEncoderConfigurationOptionsCompleted;
                GetAudioEncoderConfigurationOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioEncoderConfigurationOptionsCompletedEventHandler y = (GetAudioEncoderConfigurationOptionsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioEncoderConfigurationOptionsCompletedEventHandler>(ref getAudioEncoderConfigurationOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetMetadataConfigurationOptionsCompletedEventHandler GetMetadataConfigurationOptionsCompleted {
            add {
                GetMetadataConfigurationOptionsCompletedEventHandler eh = getMetadataConfigurationOptionsCompleted;
                GetMetadataConfigurationOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetMetadataConfigurationOptionsCompletedEventHandler y = (GetMetadataConfigurationOptionsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetMetadataConfigurationOptionsCompletedEventHandler>(ref getMetadataConfigurationOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetMetadataConfigurationOptionsCompletedEventHandler eh = getMetadataConfigurationOptionsCompleted;
                GetMetadataConfigurationOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetMetadataConfigurationOptionsCompletedEventHandler y = (GetMetadataConfigurationOptionsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetMetadataConfigurationOptionsCompletedEventHandler>(ref getMetadataConfigurationOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetAudioOutputConfigurationOptionsCompletedEventHandler GetAudioOutputConfigurationOptionsCompleted {
            add {
                GetAudioOutputConfigurationOptionsCompletedEventHandler eh = getAudioOutputConfigurationOptionsCompleted;
                GetAudioOutputConfigurationOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioOutputConfigurationOptionsCompletedEventHandler y = (GetAudioOutputConfigurationOptionsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioOutputConfigurationOptionsCompletedEventHandler>(ref getAudioOutputConfigurationOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetAudioOutputConfigurationOptionsCompletedEventHandler eh = getAudioOutputConfigurationOptionsCompleted;
                GetAudioOutputConfigurationOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioOutputConfigurationOptionsCompletedEventHandler y = (GetAudioOutputConfigurationOptionsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioOutputConfigurationOptionsCompletedEventHandler>(ref getAudioOutputConfigurationOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetAudioDecoderConfigurationOptionsCompletedEventHandler GetAudioDecoderConfigurationOptionsCompleted {
            add {
                GetAudioDecoderConfigurationOptionsCompletedEventHandler eh = getAudioDecoderConfigurationOptionsCompleted;
                GetAudioDecoderConfigurationOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioDecoderConfigurationOptionsCompletedEventHandler y = (GetAudioDecoderConfigurationOptionsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioDecoderConfigurationOptionsCompletedEventHandler>(ref getAudioDecoderConfigurationOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetAudioDecoderConfigurationOptionsCompletedEventHandler eh = getAudioDecoderConfigurationOptionsCompleted;
                GetAudioDecoderConfigurationOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetAudioDecoderConfigurationOptionsCompletedEventHandler y = (GetAudioDecoderConfigurationOptionsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetAudioDecoderConfigurationOptionsCompletedEventHandler>(ref getAudioDecoderConfigurationOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetVideoEncoderInstancesCompletedEventHandler GetVideoEncoderInstancesCompleted {
            add {
                GetVideoEncoderInstancesCompletedEventHandler eh = getVideoEncoderInstancesCompleted;
                GetVideoEncoderInstancesCompletedEventHandler x;
                do {
                    x = eh;
                    GetVideoEncoderInstancesCompletedEventHandler y = (GetVideoEncoderInstancesCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetVideoEncoderInstancesCompletedEventHandler>(ref getVideoEncoderInstancesCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetVideoEncoderInstancesCompletedEventHandler eh = getVideoEncoderInstancesCompleted;
                GetVideoEncoderInstancesCompletedEventHandler x;
                do {
                    x = eh;
                    GetVideoEncoderInstancesCompletedEventHandler y = (GetVideoEncoderInstancesCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetVideoEncoderInstancesCompletedEventHandler>(ref getVideoEncoderInstancesCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetStreamUriCompletedEventHandler GetStreamUriCompleted {
            add {
                GetStreamUriCompletedEventHandler eh = getStreamUriCompleted;
                GetStreamUriCompletedEventHandler x;
                do {
                    x = eh;
                    GetStreamUriCompletedEventHandler y = (GetStreamUriCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetStreamUriCompletedEventHandler>(ref getStreamUriCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetStreamUriCompletedEventHandler eh = getStreamUriCompleted;
                GetStreamUriCompletedEventHandler x;
                do {
                    x = eh;
                    GetStreamUriCompletedEventHandler y = (GetStreamUriCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetStreamUriCompletedEventHandler>(ref getStreamUriCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event StartMulticastStreamingCompletedEventHandler StartMulticastStreamingCompleted {
            add {
                StartMulticastStreamingCompletedEventHandler eh = startMulticastStreamingCompleted;
                StartMulticastStreamingCompletedEventHandler  x;
                do {
                    x = eh;
                    StartMulticastStreamingCompletedEventHandler y = (StartMulticastStreamingCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<StartMulticastStreamingCompletedEventHandler>(ref startMulticastStreamingCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                StartMulticastStreamingCompletedEventHandler eh = startMulticastStreamingCompleted;
                StartMulticastStreamingCompletedEventHandler  x;
                do {
                    x = eh;
                    StartMulticastStreamingCompletedEventHandler y = (StartMulticastStreamingCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<StartMulticastStreamingCompletedEventHandler>(ref startMulticastStreamingCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event StopMulticastStreamingCompletedEventHandler StopMulticastStreamingCompleted {
            add {
                StopMulticastStreamingCompletedEventHandler eh = stopMulticastStreamingCompleted;
                StopMulticastStreamingCompletedEventHandler x;
                do {
                    x = eh;
                    StopMulticastStreamingCompletedEventHandler y = (StopMulticastStreamingCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<StopMulticastStreamingCompletedEventHandler>(ref stopMulticastStreamingCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                StopMulticastStreamingCompletedEventHandler eh = stopMulticastStreamingCompleted;
                StopMulticastStreamingCompletedEventHandler x;
                do {
                    x = eh;
                    StopMulticastStreamingCompletedEventHandler y = (StopMulticastStreamingCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<StopMulticastStreamingCompletedEventHandler>(ref stopMulticastStreamingCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event SetSynchronizationPointCompletedEventHandler SetSynchronizationPointCompleted {
            add {
                SetSynchronizationPointCompletedEventHandler eh = setSynchronizationPointCompleted;
                SetSynchronizationPointCompletedEventHandler x;
                do {
                    x = eh;
                    SetSynchronizationPointCompletedEventHandler y = (SetSynchronizationPointCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetSynchronizationPointCompletedEventHandler>(ref setSynchronizationPointCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                SetSynchronizationPointCompletedEventHandler eh = setSynchronizationPointCompleted;
                SetSynchronizationPointCompletedEventHandler x;
                do {
                    x = eh;
                    SetSynchronizationPointCompletedEventHandler y = (SetSynchronizationPointCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetSynchronizationPointCompletedEventHandler>(ref setSynchronizationPointCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetSnapshotUriCompletedEventHandler GetSnapshotUriCompleted {
            add {
                GetSnapshotUriCompletedEventHandler eh = getSnapshotUriCompleted;
                GetSnapshotUriCompletedEventHandler x;
                do {
                    x = eh;
                    GetSnapshotUriCompletedEventHandler y = (GetSnapshotUriCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetSnapshotUriCompletedEventHandler>(ref getSnapshotUriCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetSnapshotUriCompletedEventHandler eh = getSnapshotUriCompleted;
                GetSnapshotUriCompletedEventHandler x;
                do {
                    x = eh;
                    GetSnapshotUriCompletedEventHandler y = (GetSnapshotUriCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetSnapshotUriCompletedEventHandler>(ref getSnapshotUriCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetVideoSourceModesCompletedEventHandler GetVideoSourceModesCompleted {
            add {
                GetVideoSourceModesCompletedEventHandler eh = getVideoSourceModesCompleted;
                GetVideoSourceModesCompletedEventHandler x;
                do {
                    x = eh;
                    GetVideoSourceModesCompletedEventHandler y = (GetVideoSourceModesCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetVideoSourceModesCompletedEventHandler>(ref getVideoSourceModesCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetVideoSourceModesCompletedEventHandler eh = getVideoSourceModesCompleted;
                GetVideoSourceModesCompletedEventHandler x;
                do {
                    x = eh;
                    GetVideoSourceModesCompletedEventHandler y = (GetVideoSourceModesCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetVideoSourceModesCompletedEventHandler>(ref getVideoSourceModesCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event SetVideoSourceModeCompletedEventHandler SetVideoSourceModeCompleted {
            add {
                SetVideoSourceModeCompletedEventHandler eh = setVideoSourceModeCompleted;
                SetVideoSourceModeCompletedEventHandler x;
                do {
                    x = eh;
                    SetVideoSourceModeCompletedEventHandler y = (SetVideoSourceModeCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetVideoSourceModeCompletedEventHandler>(ref setVideoSourceModeCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                SetVideoSourceModeCompletedEventHandler eh = setVideoSourceModeCompleted;
                SetVideoSourceModeCompletedEventHandler x;
                do {
                    x = eh;
                    SetVideoSourceModeCompletedEventHandler y = (SetVideoSourceModeCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetVideoSourceModeCompletedEventHandler>(ref setVideoSourceModeCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetOSDsCompletedEventHandler GetOSDsCompleted {
            add {
                GetOSDsCompletedEventHandler eh = getOSDsCompleted;
                GetOSDsCompletedEventHandler x;
                do {
                    x = eh;
                    GetOSDsCompletedEventHandler y = (GetOSDsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetOSDsCompletedEventHandler>(ref getOSDsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetOSDsCompletedEventHandler eh = getOSDsCompleted;
                GetOSDsCompletedEventHandler x;
                do {
                    x = eh;
                    GetOSDsCompletedEventHandler y = (GetOSDsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetOSDsCompletedEventHandler>(ref getOSDsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event GetOSDOptionsCompletedEventHandler GetOSDOptionsCompleted {
            add {
                GetOSDOptionsCompletedEventHandler eh = getOSDOptionsCompleted;
                GetOSDOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetOSDOptionsCompletedEventHandler y = (GetOSDOptionsCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetOSDOptionsCompletedEventHandler>(ref getOSDOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                GetOSDOptionsCompletedEventHandler eh = getOSDOptionsCompleted;
                GetOSDOptionsCompletedEventHandler x;
                do {
                    x = eh;
                    GetOSDOptionsCompletedEventHandler y = (GetOSDOptionsCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<GetOSDOptionsCompletedEventHandler>(ref getOSDOptionsCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event SetOSDCompletedEventHandler SetOSDCompleted {
            add {
                SetOSDCompletedEventHandler eh = setOSDCompleted;
                SetOSDCompletedEventHandler x;
                do {
                    x = eh;
                    SetOSDCompletedEventHandler y = (SetOSDCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetOSDCompletedEventHandler>(ref setOSDCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                SetOSDCompletedEventHandler eh = setOSDCompleted;
                SetOSDCompletedEventHandler x;
                do {
                    x = eh;
                    SetOSDCompletedEventHandler y = (SetOSDCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<SetOSDCompletedEventHandler>(ref setOSDCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event CreateOSDCompletedEventHandler CreateOSDCompleted {
            add {
                CreateOSDCompletedEventHandler eh = createOSDCompleted;
                CreateOSDCompletedEventHandler x;
                do {
                    x = eh;
                    CreateOSDCompletedEventHandler y = (CreateOSDCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<CreateOSDCompletedEventHandler>(ref createOSDCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                CreateOSDCompletedEventHandler eh = createOSDCompleted;
                CreateOSDCompletedEventHandler x;
                do {
                    x = eh;
                    CreateOSDCompletedEventHandler y = (CreateOSDCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<CreateOSDCompletedEventHandler>(ref createOSDCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        public event DeleteOSDCompletedEventHandler DeleteOSDCompleted {
            add {
                DeleteOSDCompletedEventHandler eh =  deleteOSDCompleted;
                DeleteOSDCompletedEventHandler x;
                do {
                    x = eh;
                    DeleteOSDCompletedEventHandler y = (DeleteOSDCompletedEventHandler)(object)System.Delegate.Combine((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<DeleteOSDCompletedEventHandler>(ref deleteOSDCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
            remove {
                DeleteOSDCompletedEventHandler eh = deleteOSDCompleted;
                DeleteOSDCompletedEventHandler x;
                do {
                    x = eh;
                    DeleteOSDCompletedEventHandler y = (DeleteOSDCompletedEventHandler)(object)System.Delegate.Remove((System.Delegate)x, (System.Delegate)value);
                    eh = System.Threading.Interlocked.CompareExchange<DeleteOSDCompletedEventHandler>(ref deleteOSDCompleted, y, x);
                }
                while ((object)eh != (object)x);
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetServiceCapabilities", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Capabilities")]
        public Capabilities2 GetServiceCapabilities() {
            object[] results = this.Invoke("GetServiceCapabilities", new object[0]);
            return ((Capabilities2)(results[0]));
        }
        
        public System.IAsyncResult BeginGetServiceCapabilities(System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetServiceCapabilities", new object[0], callback, asyncState);
        }
        
        public Capabilities2 EndGetServiceCapabilities(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((Capabilities2)(results[0]));
        }
        
        public void GetServiceCapabilitiesAsync() {
            this.GetServiceCapabilitiesAsync(null);
        }
        
        public void GetServiceCapabilitiesAsync(object userState) {
            if ((this.GetServiceCapabilitiesOperationCompleted == null)) {
                this.GetServiceCapabilitiesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetServiceCapabilitiesOperationCompleted);
            }
            this.InvokeAsync("GetServiceCapabilities", new object[0], this.GetServiceCapabilitiesOperationCompleted, userState);
        }
        
        private void OnGetServiceCapabilitiesOperationCompleted(object arg) {
            if ((this.getServiceCapabilitiesCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getServiceCapabilitiesCompleted(this, new GetServiceCapabilitiesCompletedEventArgs1(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/CreateProfile", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Token")]
        public string CreateProfile(string Name, [System.Xml.Serialization.XmlElementAttribute("Configuration")] ConfigurationRef[] Configuration) {
            object[] results = this.Invoke("CreateProfile", new object[] {
                        Name,
                        Configuration});
            return ((string)(results[0]));
        }
        
        public System.IAsyncResult BeginCreateProfile(string Name, ConfigurationRef[] Configuration, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("CreateProfile", new object[] {
                        Name,
                        Configuration}, callback, asyncState);
        }
        
        public string EndCreateProfile(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }
        
        public void CreateProfileAsync(string Name, ConfigurationRef[] Configuration) {
            this.CreateProfileAsync(Name, Configuration, null);
        }
        
        public void CreateProfileAsync(string Name, ConfigurationRef[] Configuration, object userState) {
            if ((this.CreateProfileOperationCompleted == null)) {
                this.CreateProfileOperationCompleted = new System.Threading.SendOrPostCallback(this.OnCreateProfileOperationCompleted);
            }
            this.InvokeAsync("CreateProfile", new object[] {
                        Name,
                        Configuration}, this.CreateProfileOperationCompleted, userState);
        }
        
        private void OnCreateProfileOperationCompleted(object arg) {
            if ((this.createProfileCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.createProfileCompleted(this, new CreateProfileCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetProfiles", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Profiles")]
        public MediaProfile[] GetProfiles(string Token, [System.Xml.Serialization.XmlElementAttribute("Type")] string[] Type) {
            object[] results = this.Invoke("GetProfiles", new object[] {
                        Token,
                        Type});
            return ((MediaProfile[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetProfiles(string Token, string[] Type, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetProfiles", new object[] {
                        Token,
                        Type}, callback, asyncState);
        }
        
        public MediaProfile[] EndGetProfiles(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((MediaProfile[])(results[0]));
        }
        
        public void GetProfilesAsync(string Token, string[] Type) {
            this.GetProfilesAsync(Token, Type, null);
        }
        
        public void GetProfilesAsync(string Token, string[] Type, object userState) {
            if ((this.GetProfilesOperationCompleted == null)) {
                this.GetProfilesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetProfilesOperationCompleted);
            }
            this.InvokeAsync("GetProfiles", new object[] {
                        Token,
                        Type}, this.GetProfilesOperationCompleted, userState);
        }
        
        private void OnGetProfilesOperationCompleted(object arg) {
            if ((this.getProfilesCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getProfilesCompleted(this, new GetProfilesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/AddConfiguration", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void AddConfiguration(string ProfileToken, string Name, [System.Xml.Serialization.XmlElementAttribute("Configuration")] ConfigurationRef[] Configuration) {
            this.Invoke("AddConfiguration", new object[] {
                        ProfileToken,
                        Name,
                        Configuration});
        }
        
        public System.IAsyncResult BeginAddConfiguration(string ProfileToken, string Name, ConfigurationRef[] Configuration, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("AddConfiguration", new object[] {
                        ProfileToken,
                        Name,
                        Configuration}, callback, asyncState);
        }
        
        public void EndAddConfiguration(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void AddConfigurationAsync(string ProfileToken, string Name, ConfigurationRef[] Configuration) {
            this.AddConfigurationAsync(ProfileToken, Name, Configuration, null);
        }
        
        public void AddConfigurationAsync(string ProfileToken, string Name, ConfigurationRef[] Configuration, object userState) {
            if ((this.AddConfigurationOperationCompleted == null)) {
                this.AddConfigurationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnAddConfigurationOperationCompleted);
            }
            this.InvokeAsync("AddConfiguration", new object[] {
                        ProfileToken,
                        Name,
                        Configuration}, this.AddConfigurationOperationCompleted, userState);
        }
        
        private void OnAddConfigurationOperationCompleted(object arg) {
            if ((this.addConfigurationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.addConfigurationCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/RemoveConfiguration", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void RemoveConfiguration(string ProfileToken, [System.Xml.Serialization.XmlElementAttribute("Configuration")] ConfigurationRef[] Configuration) {
            this.Invoke("RemoveConfiguration", new object[] {
                        ProfileToken,
                        Configuration});
        }
        
        public System.IAsyncResult BeginRemoveConfiguration(string ProfileToken, ConfigurationRef[] Configuration, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("RemoveConfiguration", new object[] {
                        ProfileToken,
                        Configuration}, callback, asyncState);
        }
        
        public void EndRemoveConfiguration(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void RemoveConfigurationAsync(string ProfileToken, ConfigurationRef[] Configuration) {
            this.RemoveConfigurationAsync(ProfileToken, Configuration, null);
        }
        
        public void RemoveConfigurationAsync(string ProfileToken, ConfigurationRef[] Configuration, object userState) {
            if ((this.RemoveConfigurationOperationCompleted == null)) {
                this.RemoveConfigurationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnRemoveConfigurationOperationCompleted);
            }
            this.InvokeAsync("RemoveConfiguration", new object[] {
                        ProfileToken,
                        Configuration}, this.RemoveConfigurationOperationCompleted, userState);
        }
        
        private void OnRemoveConfigurationOperationCompleted(object arg) {
            if ((this.removeConfigurationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.removeConfigurationCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/DeleteProfile", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void DeleteProfile(string Token) {
            this.Invoke("DeleteProfile", new object[] {
                        Token});
        }
        
        public System.IAsyncResult BeginDeleteProfile(string Token, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("DeleteProfile", new object[] {
                        Token}, callback, asyncState);
        }
        
        public void EndDeleteProfile(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void DeleteProfileAsync(string Token) {
            this.DeleteProfileAsync(Token, null);
        }
        
        public void DeleteProfileAsync(string Token, object userState) {
            if ((this.DeleteProfileOperationCompleted == null)) {
                this.DeleteProfileOperationCompleted = new System.Threading.SendOrPostCallback(this.OnDeleteProfileOperationCompleted);
            }
            this.InvokeAsync("DeleteProfile", new object[] {
                        Token}, this.DeleteProfileOperationCompleted, userState);
        }
        
        private void OnDeleteProfileOperationCompleted(object arg) {
            if ((this.deleteProfileCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.deleteProfileCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetVideoSourceConfigurations", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Configurations")]
        public VideoSourceConfiguration[] GetVideoSourceConfigurations(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetVideoSourceConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((VideoSourceConfiguration[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetVideoSourceConfigurations(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetVideoSourceConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public VideoSourceConfiguration[] EndGetVideoSourceConfigurations(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((VideoSourceConfiguration[])(results[0]));
        }
        
        public void GetVideoSourceConfigurationsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetVideoSourceConfigurationsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetVideoSourceConfigurationsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetVideoSourceConfigurationsOperationCompleted == null)) {
                this.GetVideoSourceConfigurationsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetVideoSourceConfigurationsOperationCompleted);
            }
            this.InvokeAsync("GetVideoSourceConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetVideoSourceConfigurationsOperationCompleted, userState);
        }
        
        private void OnGetVideoSourceConfigurationsOperationCompleted(object arg) {
            if ((this.getVideoSourceConfigurationsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getVideoSourceConfigurationsCompleted(this, new GetVideoSourceConfigurationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetVideoEncoderConfigurations", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Configurations")]
        public VideoEncoder2Configuration[] GetVideoEncoderConfigurations(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetVideoEncoderConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((VideoEncoder2Configuration[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetVideoEncoderConfigurations(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetVideoEncoderConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public VideoEncoder2Configuration[] EndGetVideoEncoderConfigurations(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((VideoEncoder2Configuration[])(results[0]));
        }
        
        public void GetVideoEncoderConfigurationsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetVideoEncoderConfigurationsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetVideoEncoderConfigurationsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetVideoEncoderConfigurationsOperationCompleted == null)) {
                this.GetVideoEncoderConfigurationsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetVideoEncoderConfigurationsOperationCompleted);
            }
            this.InvokeAsync("GetVideoEncoderConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetVideoEncoderConfigurationsOperationCompleted, userState);
        }
        
        private void OnGetVideoEncoderConfigurationsOperationCompleted(object arg) {
            if ((this.getVideoEncoderConfigurationsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getVideoEncoderConfigurationsCompleted(this, new GetVideoEncoderConfigurationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetAudioSourceConfigurations/", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Configurations")]
        public AudioSourceConfiguration[] GetAudioSourceConfigurations(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetAudioSourceConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((AudioSourceConfiguration[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetAudioSourceConfigurations(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetAudioSourceConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public AudioSourceConfiguration[] EndGetAudioSourceConfigurations(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((AudioSourceConfiguration[])(results[0]));
        }
        
        public void GetAudioSourceConfigurationsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetAudioSourceConfigurationsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetAudioSourceConfigurationsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetAudioSourceConfigurationsOperationCompleted == null)) {
                this.GetAudioSourceConfigurationsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAudioSourceConfigurationsOperationCompleted);
            }
            this.InvokeAsync("GetAudioSourceConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetAudioSourceConfigurationsOperationCompleted, userState);
        }
        
        private void OnGetAudioSourceConfigurationsOperationCompleted(object arg) {
            if ((this.getAudioSourceConfigurationsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getAudioSourceConfigurationsCompleted(this, new GetAudioSourceConfigurationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetAudioEncoderConfigurations", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Configurations")]
        public AudioEncoder2Configuration[] GetAudioEncoderConfigurations(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetAudioEncoderConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((AudioEncoder2Configuration[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetAudioEncoderConfigurations(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetAudioEncoderConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public AudioEncoder2Configuration[] EndGetAudioEncoderConfigurations(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((AudioEncoder2Configuration[])(results[0]));
        }
        
        public void GetAudioEncoderConfigurationsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetAudioEncoderConfigurationsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetAudioEncoderConfigurationsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetAudioEncoderConfigurationsOperationCompleted == null)) {
                this.GetAudioEncoderConfigurationsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAudioEncoderConfigurationsOperationCompleted);
            }
            this.InvokeAsync("GetAudioEncoderConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetAudioEncoderConfigurationsOperationCompleted, userState);
        }
        
        private void OnGetAudioEncoderConfigurationsOperationCompleted(object arg) {
            if ((this.getAudioEncoderConfigurationsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getAudioEncoderConfigurationsCompleted(this, new GetAudioEncoderConfigurationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetAnalyticsConfigurations", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Configurations")]
        public VideoAnalyticsConfiguration[] GetAnalyticsConfigurations(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetAnalyticsConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((VideoAnalyticsConfiguration[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetAnalyticsConfigurations(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetAnalyticsConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public VideoAnalyticsConfiguration[] EndGetAnalyticsConfigurations(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((VideoAnalyticsConfiguration[])(results[0]));
        }
        
        public void GetAnalyticsConfigurationsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetAnalyticsConfigurationsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetAnalyticsConfigurationsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetAnalyticsConfigurationsOperationCompleted == null)) {
                this.GetAnalyticsConfigurationsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAnalyticsConfigurationsOperationCompleted);
            }
            this.InvokeAsync("GetAnalyticsConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetAnalyticsConfigurationsOperationCompleted, userState);
        }
        
        private void OnGetAnalyticsConfigurationsOperationCompleted(object arg) {
            if ((this.getAnalyticsConfigurationsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getAnalyticsConfigurationsCompleted(this, new GetAnalyticsConfigurationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetMetadataConfigurations", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Configurations")]
        public MetadataConfiguration[] GetMetadataConfigurations(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetMetadataConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((MetadataConfiguration[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetMetadataConfigurations(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetMetadataConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public MetadataConfiguration[] EndGetMetadataConfigurations(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((MetadataConfiguration[])(results[0]));
        }
        
        public void GetMetadataConfigurationsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetMetadataConfigurationsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetMetadataConfigurationsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetMetadataConfigurationsOperationCompleted == null)) {
                this.GetMetadataConfigurationsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetMetadataConfigurationsOperationCompleted);
            }
            this.InvokeAsync("GetMetadataConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetMetadataConfigurationsOperationCompleted, userState);
        }
        
        private void OnGetMetadataConfigurationsOperationCompleted(object arg) {
            if ((this.getMetadataConfigurationsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getMetadataConfigurationsCompleted(this, new GetMetadataConfigurationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetAudioOutputConfigurations", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Configurations")]
        public AudioOutputConfiguration[] GetAudioOutputConfigurations(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetAudioOutputConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((AudioOutputConfiguration[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetAudioOutputConfigurations(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetAudioOutputConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public AudioOutputConfiguration[] EndGetAudioOutputConfigurations(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((AudioOutputConfiguration[])(results[0]));
        }
        
        public void GetAudioOutputConfigurationsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetAudioOutputConfigurationsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetAudioOutputConfigurationsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetAudioOutputConfigurationsOperationCompleted == null)) {
                this.GetAudioOutputConfigurationsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAudioOutputConfigurationsOperationCompleted);
            }
            this.InvokeAsync("GetAudioOutputConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetAudioOutputConfigurationsOperationCompleted, userState);
        }
        
        private void OnGetAudioOutputConfigurationsOperationCompleted(object arg) {
            if ((this.getAudioOutputConfigurationsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getAudioOutputConfigurationsCompleted(this, new GetAudioOutputConfigurationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetAudioDecoderConfigurations", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Configurations")]
        public AudioDecoderConfiguration[] GetAudioDecoderConfigurations(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetAudioDecoderConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((AudioDecoderConfiguration[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetAudioDecoderConfigurations(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetAudioDecoderConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public AudioDecoderConfiguration[] EndGetAudioDecoderConfigurations(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((AudioDecoderConfiguration[])(results[0]));
        }
        
        public void GetAudioDecoderConfigurationsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetAudioDecoderConfigurationsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetAudioDecoderConfigurationsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetAudioDecoderConfigurationsOperationCompleted == null)) {
                this.GetAudioDecoderConfigurationsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAudioDecoderConfigurationsOperationCompleted);
            }
            this.InvokeAsync("GetAudioDecoderConfigurations", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetAudioDecoderConfigurationsOperationCompleted, userState);
        }
        
        private void OnGetAudioDecoderConfigurationsOperationCompleted(object arg) {
            if ((this.getAudioDecoderConfigurationsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getAudioDecoderConfigurationsCompleted(this, new GetAudioDecoderConfigurationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/SetVideoSourceConfiguration", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetVideoSourceConfiguration(VideoSourceConfiguration Configuration) {
            this.Invoke("SetVideoSourceConfiguration", new object[] {
                        Configuration});
        }
        
        public System.IAsyncResult BeginSetVideoSourceConfiguration(VideoSourceConfiguration Configuration, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetVideoSourceConfiguration", new object[] {
                        Configuration}, callback, asyncState);
        }
        
        public void EndSetVideoSourceConfiguration(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void SetVideoSourceConfigurationAsync(VideoSourceConfiguration Configuration) {
            this.SetVideoSourceConfigurationAsync(Configuration, null);
        }
        
        public void SetVideoSourceConfigurationAsync(VideoSourceConfiguration Configuration, object userState) {
            if ((this.SetVideoSourceConfigurationOperationCompleted == null)) {
                this.SetVideoSourceConfigurationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetVideoSourceConfigurationOperationCompleted);
            }
            this.InvokeAsync("SetVideoSourceConfiguration", new object[] {
                        Configuration}, this.SetVideoSourceConfigurationOperationCompleted, userState);
        }
        
        private void OnSetVideoSourceConfigurationOperationCompleted(object arg) {
            if ((this.setVideoSourceConfigurationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.setVideoSourceConfigurationCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/SetVideoEncoderConfiguration", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetVideoEncoderConfiguration(VideoEncoder2Configuration Configuration) {
            this.Invoke("SetVideoEncoderConfiguration", new object[] {
                        Configuration});
        }
        
        public System.IAsyncResult BeginSetVideoEncoderConfiguration(VideoEncoder2Configuration Configuration, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetVideoEncoderConfiguration", new object[] {
                        Configuration}, callback, asyncState);
        }
        
        public void EndSetVideoEncoderConfiguration(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void SetVideoEncoderConfigurationAsync(VideoEncoder2Configuration Configuration) {
            this.SetVideoEncoderConfigurationAsync(Configuration, null);
        }
        
        public void SetVideoEncoderConfigurationAsync(VideoEncoder2Configuration Configuration, object userState) {
            if ((this.SetVideoEncoderConfigurationOperationCompleted == null)) {
                this.SetVideoEncoderConfigurationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetVideoEncoderConfigurationOperationCompleted);
            }
            this.InvokeAsync("SetVideoEncoderConfiguration", new object[] {
                        Configuration}, this.SetVideoEncoderConfigurationOperationCompleted, userState);
        }
        
        private void OnSetVideoEncoderConfigurationOperationCompleted(object arg) {
            if ((this.setVideoEncoderConfigurationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.setVideoEncoderConfigurationCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/SetAudioSourceConfiguration", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetAudioSourceConfiguration(AudioSourceConfiguration Configuration) {
            this.Invoke("SetAudioSourceConfiguration", new object[] {
                        Configuration});
        }
        
        public System.IAsyncResult BeginSetAudioSourceConfiguration(AudioSourceConfiguration Configuration, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetAudioSourceConfiguration", new object[] {
                        Configuration}, callback, asyncState);
        }
        
        public void EndSetAudioSourceConfiguration(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void SetAudioSourceConfigurationAsync(AudioSourceConfiguration Configuration) {
            this.SetAudioSourceConfigurationAsync(Configuration, null);
        }
        
        public void SetAudioSourceConfigurationAsync(AudioSourceConfiguration Configuration, object userState) {
            if ((this.SetAudioSourceConfigurationOperationCompleted == null)) {
                this.SetAudioSourceConfigurationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetAudioSourceConfigurationOperationCompleted);
            }
            this.InvokeAsync("SetAudioSourceConfiguration", new object[] {
                        Configuration}, this.SetAudioSourceConfigurationOperationCompleted, userState);
        }
        
        private void OnSetAudioSourceConfigurationOperationCompleted(object arg) {
            if ((this.setAudioSourceConfigurationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.setAudioSourceConfigurationCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/SetAudioEncoderConfiguration", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetAudioEncoderConfiguration(AudioEncoder2Configuration Configuration) {
            this.Invoke("SetAudioEncoderConfiguration", new object[] {
                        Configuration});
        }
        
        public System.IAsyncResult BeginSetAudioEncoderConfiguration(AudioEncoder2Configuration Configuration, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetAudioEncoderConfiguration", new object[] {
                        Configuration}, callback, asyncState);
        }
        
        public void EndSetAudioEncoderConfiguration(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void SetAudioEncoderConfigurationAsync(AudioEncoder2Configuration Configuration) {
            this.SetAudioEncoderConfigurationAsync(Configuration, null);
        }
        
        public void SetAudioEncoderConfigurationAsync(AudioEncoder2Configuration Configuration, object userState) {
            if ((this.SetAudioEncoderConfigurationOperationCompleted == null)) {
                this.SetAudioEncoderConfigurationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetAudioEncoderConfigurationOperationCompleted);
            }
            this.InvokeAsync("SetAudioEncoderConfiguration", new object[] {
                        Configuration}, this.SetAudioEncoderConfigurationOperationCompleted, userState);
        }
        
        private void OnSetAudioEncoderConfigurationOperationCompleted(object arg) {
            if ((this.setAudioEncoderConfigurationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.setAudioEncoderConfigurationCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/SetMetadataConfiguration", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetMetadataConfiguration(MetadataConfiguration Configuration) {
            this.Invoke("SetMetadataConfiguration", new object[] {
                        Configuration});
        }
        
        public System.IAsyncResult BeginSetMetadataConfiguration(MetadataConfiguration Configuration, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetMetadataConfiguration", new object[] {
                        Configuration}, callback, asyncState);
        }
        
        public void EndSetMetadataConfiguration(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void SetMetadataConfigurationAsync(MetadataConfiguration Configuration) {
            this.SetMetadataConfigurationAsync(Configuration, null);
        }
        
        public void SetMetadataConfigurationAsync(MetadataConfiguration Configuration, object userState) {
            if ((this.SetMetadataConfigurationOperationCompleted == null)) {
                this.SetMetadataConfigurationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetMetadataConfigurationOperationCompleted);
            }
            this.InvokeAsync("SetMetadataConfiguration", new object[] {
                        Configuration}, this.SetMetadataConfigurationOperationCompleted, userState);
        }
        
        private void OnSetMetadataConfigurationOperationCompleted(object arg) {
            if ((this.setMetadataConfigurationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.setMetadataConfigurationCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/SetAudioOutputConfiguration", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetAudioOutputConfiguration(AudioOutputConfiguration Configuration) {
            this.Invoke("SetAudioOutputConfiguration", new object[] {
                        Configuration});
        }
        
        public System.IAsyncResult BeginSetAudioOutputConfiguration(AudioOutputConfiguration Configuration, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetAudioOutputConfiguration", new object[] {
                        Configuration}, callback, asyncState);
        }
        
        public void EndSetAudioOutputConfiguration(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void SetAudioOutputConfigurationAsync(AudioOutputConfiguration Configuration) {
            this.SetAudioOutputConfigurationAsync(Configuration, null);
        }
        
        public void SetAudioOutputConfigurationAsync(AudioOutputConfiguration Configuration, object userState) {
            if ((this.SetAudioOutputConfigurationOperationCompleted == null)) {
                this.SetAudioOutputConfigurationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetAudioOutputConfigurationOperationCompleted);
            }
            this.InvokeAsync("SetAudioOutputConfiguration", new object[] {
                        Configuration}, this.SetAudioOutputConfigurationOperationCompleted, userState);
        }
        
        private void OnSetAudioOutputConfigurationOperationCompleted(object arg) {
            if ((this.setAudioOutputConfigurationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.setAudioOutputConfigurationCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/SetAudioDecoderConfiguration", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetAudioDecoderConfiguration(AudioDecoderConfiguration Configuration) {
            this.Invoke("SetAudioDecoderConfiguration", new object[] {
                        Configuration});
        }
        
        public System.IAsyncResult BeginSetAudioDecoderConfiguration(AudioDecoderConfiguration Configuration, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetAudioDecoderConfiguration", new object[] {
                        Configuration}, callback, asyncState);
        }
        
        public void EndSetAudioDecoderConfiguration(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void SetAudioDecoderConfigurationAsync(AudioDecoderConfiguration Configuration) {
            this.SetAudioDecoderConfigurationAsync(Configuration, null);
        }
        
        public void SetAudioDecoderConfigurationAsync(AudioDecoderConfiguration Configuration, object userState) {
            if ((this.SetAudioDecoderConfigurationOperationCompleted == null)) {
                this.SetAudioDecoderConfigurationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetAudioDecoderConfigurationOperationCompleted);
            }
            this.InvokeAsync("SetAudioDecoderConfiguration", new object[] {
                        Configuration}, this.SetAudioDecoderConfigurationOperationCompleted, userState);
        }
        
        private void OnSetAudioDecoderConfigurationOperationCompleted(object arg) {
            if ((this.setAudioDecoderConfigurationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.setAudioDecoderConfigurationCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetVideoSourceConfigurationOptions/", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Options")]
        public VideoSourceConfigurationOptions GetVideoSourceConfigurationOptions(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetVideoSourceConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((VideoSourceConfigurationOptions)(results[0]));
        }
        
        public System.IAsyncResult BeginGetVideoSourceConfigurationOptions(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetVideoSourceConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public VideoSourceConfigurationOptions EndGetVideoSourceConfigurationOptions(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((VideoSourceConfigurationOptions)(results[0]));
        }
        
        public void GetVideoSourceConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetVideoSourceConfigurationOptionsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetVideoSourceConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetVideoSourceConfigurationOptionsOperationCompleted == null)) {
                this.GetVideoSourceConfigurationOptionsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetVideoSourceConfigurationOptionsOperationCompleted);
            }
            this.InvokeAsync("GetVideoSourceConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetVideoSourceConfigurationOptionsOperationCompleted, userState);
        }
        
        private void OnGetVideoSourceConfigurationOptionsOperationCompleted(object arg) {
            if ((this.getVideoSourceConfigurationOptionsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getVideoSourceConfigurationOptionsCompleted(this, new GetVideoSourceConfigurationOptionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetVideoEncoderConfigurationOptions", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Options")]
        public VideoEncoder2ConfigurationOptions[] GetVideoEncoderConfigurationOptions(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetVideoEncoderConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((VideoEncoder2ConfigurationOptions[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetVideoEncoderConfigurationOptions(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetVideoEncoderConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public VideoEncoder2ConfigurationOptions[] EndGetVideoEncoderConfigurationOptions(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((VideoEncoder2ConfigurationOptions[])(results[0]));
        }
        
        public void GetVideoEncoderConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetVideoEncoderConfigurationOptionsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetVideoEncoderConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetVideoEncoderConfigurationOptionsOperationCompleted == null)) {
                this.GetVideoEncoderConfigurationOptionsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetVideoEncoderConfigurationOptionsOperationCompleted);
            }
            this.InvokeAsync("GetVideoEncoderConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetVideoEncoderConfigurationOptionsOperationCompleted, userState);
        }
        
        private void OnGetVideoEncoderConfigurationOptionsOperationCompleted(object arg) {
            if ((this.getVideoEncoderConfigurationOptionsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getVideoEncoderConfigurationOptionsCompleted(this, new GetVideoEncoderConfigurationOptionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetAudioSourceConfigurationOptions", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Options")]
        public AudioSourceConfigurationOptions GetAudioSourceConfigurationOptions(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetAudioSourceConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((AudioSourceConfigurationOptions)(results[0]));
        }
        
        public System.IAsyncResult BeginGetAudioSourceConfigurationOptions(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetAudioSourceConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public AudioSourceConfigurationOptions EndGetAudioSourceConfigurationOptions(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((AudioSourceConfigurationOptions)(results[0]));
        }
        
        public void GetAudioSourceConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetAudioSourceConfigurationOptionsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetAudioSourceConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetAudioSourceConfigurationOptionsOperationCompleted == null)) {
                this.GetAudioSourceConfigurationOptionsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAudioSourceConfigurationOptionsOperationCompleted);
            }
            this.InvokeAsync("GetAudioSourceConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetAudioSourceConfigurationOptionsOperationCompleted, userState);
        }
        
        private void OnGetAudioSourceConfigurationOptionsOperationCompleted(object arg) {
            if ((this.getAudioSourceConfigurationOptionsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getAudioSourceConfigurationOptionsCompleted(this, new GetAudioSourceConfigurationOptionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetAudioEncoderConfigurationOptions", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Options")]
        public AudioEncoder2ConfigurationOptions[] GetAudioEncoderConfigurationOptions(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetAudioEncoderConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((AudioEncoder2ConfigurationOptions[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetAudioEncoderConfigurationOptions(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetAudioEncoderConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public AudioEncoder2ConfigurationOptions[] EndGetAudioEncoderConfigurationOptions(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((AudioEncoder2ConfigurationOptions[])(results[0]));
        }
        
        public void GetAudioEncoderConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetAudioEncoderConfigurationOptionsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetAudioEncoderConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetAudioEncoderConfigurationOptionsOperationCompleted == null)) {
                this.GetAudioEncoderConfigurationOptionsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAudioEncoderConfigurationOptionsOperationCompleted);
            }
            this.InvokeAsync("GetAudioEncoderConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetAudioEncoderConfigurationOptionsOperationCompleted, userState);
        }
        
        private void OnGetAudioEncoderConfigurationOptionsOperationCompleted(object arg) {
            if ((this.getAudioEncoderConfigurationOptionsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getAudioEncoderConfigurationOptionsCompleted(this, new GetAudioEncoderConfigurationOptionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetMetadataConfigurationOptions", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Options")]
        public MetadataConfigurationOptions GetMetadataConfigurationOptions(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetMetadataConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((MetadataConfigurationOptions)(results[0]));
        }
        
        public System.IAsyncResult BeginGetMetadataConfigurationOptions(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetMetadataConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public MetadataConfigurationOptions EndGetMetadataConfigurationOptions(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((MetadataConfigurationOptions)(results[0]));
        }
        
        public void GetMetadataConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetMetadataConfigurationOptionsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetMetadataConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetMetadataConfigurationOptionsOperationCompleted == null)) {
                this.GetMetadataConfigurationOptionsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetMetadataConfigurationOptionsOperationCompleted);
            }
            this.InvokeAsync("GetMetadataConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetMetadataConfigurationOptionsOperationCompleted, userState);
        }
        
        private void OnGetMetadataConfigurationOptionsOperationCompleted(object arg) {
            if ((this.getMetadataConfigurationOptionsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getMetadataConfigurationOptionsCompleted(this, new GetMetadataConfigurationOptionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetAudioOutputConfigurationOptions", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Options")]
        public AudioOutputConfigurationOptions GetAudioOutputConfigurationOptions(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetAudioOutputConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((AudioOutputConfigurationOptions)(results[0]));
        }
        
        public System.IAsyncResult BeginGetAudioOutputConfigurationOptions(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetAudioOutputConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public AudioOutputConfigurationOptions EndGetAudioOutputConfigurationOptions(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((AudioOutputConfigurationOptions)(results[0]));
        }
        
        public void GetAudioOutputConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetAudioOutputConfigurationOptionsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetAudioOutputConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetAudioOutputConfigurationOptionsOperationCompleted == null)) {
                this.GetAudioOutputConfigurationOptionsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAudioOutputConfigurationOptionsOperationCompleted);
            }
            this.InvokeAsync("GetAudioOutputConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetAudioOutputConfigurationOptionsOperationCompleted, userState);
        }
        
        private void OnGetAudioOutputConfigurationOptionsOperationCompleted(object arg) {
            if ((this.getAudioOutputConfigurationOptionsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getAudioOutputConfigurationOptionsCompleted(this, new GetAudioOutputConfigurationOptionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetAudioDecoderConfigurationOptions", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Options")]
        public AudioEncoder2ConfigurationOptions[] GetAudioDecoderConfigurationOptions(string ConfigurationToken, string ProfileToken) {
            object[] results = this.Invoke("GetAudioDecoderConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken});
            return ((AudioEncoder2ConfigurationOptions[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetAudioDecoderConfigurationOptions(string ConfigurationToken, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetAudioDecoderConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken}, callback, asyncState);
        }
        
        public AudioEncoder2ConfigurationOptions[] EndGetAudioDecoderConfigurationOptions(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((AudioEncoder2ConfigurationOptions[])(results[0]));
        }
        
        public void GetAudioDecoderConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken) {
            this.GetAudioDecoderConfigurationOptionsAsync(ConfigurationToken, ProfileToken, null);
        }
        
        public void GetAudioDecoderConfigurationOptionsAsync(string ConfigurationToken, string ProfileToken, object userState) {
            if ((this.GetAudioDecoderConfigurationOptionsOperationCompleted == null)) {
                this.GetAudioDecoderConfigurationOptionsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAudioDecoderConfigurationOptionsOperationCompleted);
            }
            this.InvokeAsync("GetAudioDecoderConfigurationOptions", new object[] {
                        ConfigurationToken,
                        ProfileToken}, this.GetAudioDecoderConfigurationOptionsOperationCompleted, userState);
        }
        
        private void OnGetAudioDecoderConfigurationOptionsOperationCompleted(object arg) {
            if ((this.getAudioDecoderConfigurationOptionsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getAudioDecoderConfigurationOptionsCompleted(this, new GetAudioDecoderConfigurationOptionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetVideoEncoderInstances", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Info")]
        public EncoderInstanceInfo GetVideoEncoderInstances(string ConfigurationToken) {
            object[] results = this.Invoke("GetVideoEncoderInstances", new object[] {
                        ConfigurationToken});
            return ((EncoderInstanceInfo)(results[0]));
        }
        
        public System.IAsyncResult BeginGetVideoEncoderInstances(string ConfigurationToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetVideoEncoderInstances", new object[] {
                        ConfigurationToken}, callback, asyncState);
        }
        
        public EncoderInstanceInfo EndGetVideoEncoderInstances(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((EncoderInstanceInfo)(results[0]));
        }
        
        public void GetVideoEncoderInstancesAsync(string ConfigurationToken) {
            this.GetVideoEncoderInstancesAsync(ConfigurationToken, null);
        }
        
        public void GetVideoEncoderInstancesAsync(string ConfigurationToken, object userState) {
            if ((this.GetVideoEncoderInstancesOperationCompleted == null)) {
                this.GetVideoEncoderInstancesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetVideoEncoderInstancesOperationCompleted);
            }
            this.InvokeAsync("GetVideoEncoderInstances", new object[] {
                        ConfigurationToken}, this.GetVideoEncoderInstancesOperationCompleted, userState);
        }
        
        private void OnGetVideoEncoderInstancesOperationCompleted(object arg) {
            if ((this.getVideoEncoderInstancesCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getVideoEncoderInstancesCompleted(this, new GetVideoEncoderInstancesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetStreamUri", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Uri", DataType="anyURI")]
        public string GetStreamUri(string Protocol, string ProfileToken) {
            object[] results = this.Invoke("GetStreamUri", new object[] {
                        Protocol,
                        ProfileToken});
            return ((string)(results[0]));
        }
        
        public System.IAsyncResult BeginGetStreamUri(string Protocol, string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetStreamUri", new object[] {
                        Protocol,
                        ProfileToken}, callback, asyncState);
        }
        
        public string EndGetStreamUri(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }
        
        public void GetStreamUriAsync(string Protocol, string ProfileToken) {
            this.GetStreamUriAsync(Protocol, ProfileToken, null);
        }
        
        public void GetStreamUriAsync(string Protocol, string ProfileToken, object userState) {
            if ((this.GetStreamUriOperationCompleted == null)) {
                this.GetStreamUriOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetStreamUriOperationCompleted);
            }
            this.InvokeAsync("GetStreamUri", new object[] {
                        Protocol,
                        ProfileToken}, this.GetStreamUriOperationCompleted, userState);
        }
        
        private void OnGetStreamUriOperationCompleted(object arg) {
            if ((this.getStreamUriCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getStreamUriCompleted(this, new GetStreamUriCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/StartMulticastStreaming", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void StartMulticastStreaming(string ProfileToken) {
            this.Invoke("StartMulticastStreaming", new object[] {
                        ProfileToken});
        }
        
        public System.IAsyncResult BeginStartMulticastStreaming(string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("StartMulticastStreaming", new object[] {
                        ProfileToken}, callback, asyncState);
        }
        
        public void EndStartMulticastStreaming(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void StartMulticastStreamingAsync(string ProfileToken) {
            this.StartMulticastStreamingAsync(ProfileToken, null);
        }
        
        public void StartMulticastStreamingAsync(string ProfileToken, object userState) {
            if ((this.StartMulticastStreamingOperationCompleted == null)) {
                this.StartMulticastStreamingOperationCompleted = new System.Threading.SendOrPostCallback(this.OnStartMulticastStreamingOperationCompleted);
            }
            this.InvokeAsync("StartMulticastStreaming", new object[] {
                        ProfileToken}, this.StartMulticastStreamingOperationCompleted, userState);
        }
        
        private void OnStartMulticastStreamingOperationCompleted(object arg) {
            if ((this.startMulticastStreamingCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.startMulticastStreamingCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/StopMulticastStreaming", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void StopMulticastStreaming(string ProfileToken) {
            this.Invoke("StopMulticastStreaming", new object[] {
                        ProfileToken});
        }
        
        public System.IAsyncResult BeginStopMulticastStreaming(string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("StopMulticastStreaming", new object[] {
                        ProfileToken}, callback, asyncState);
        }
        
        public void EndStopMulticastStreaming(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void StopMulticastStreamingAsync(string ProfileToken) {
            this.StopMulticastStreamingAsync(ProfileToken, null);
        }
        
        public void StopMulticastStreamingAsync(string ProfileToken, object userState) {
            if ((this.StopMulticastStreamingOperationCompleted == null)) {
                this.StopMulticastStreamingOperationCompleted = new System.Threading.SendOrPostCallback(this.OnStopMulticastStreamingOperationCompleted);
            }
            this.InvokeAsync("StopMulticastStreaming", new object[] {
                        ProfileToken}, this.StopMulticastStreamingOperationCompleted, userState);
        }
        
        private void OnStopMulticastStreamingOperationCompleted(object arg) {
            if ((this.stopMulticastStreamingCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.stopMulticastStreamingCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/SetSynchronizationPoint", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetSynchronizationPoint(string ProfileToken) {
            this.Invoke("SetSynchronizationPoint", new object[] {
                        ProfileToken});
        }
        
        public System.IAsyncResult BeginSetSynchronizationPoint(string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetSynchronizationPoint", new object[] {
                        ProfileToken}, callback, asyncState);
        }
        
        public void EndSetSynchronizationPoint(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void SetSynchronizationPointAsync(string ProfileToken) {
            this.SetSynchronizationPointAsync(ProfileToken, null);
        }
        
        public void SetSynchronizationPointAsync(string ProfileToken, object userState) {
            if ((this.SetSynchronizationPointOperationCompleted == null)) {
                this.SetSynchronizationPointOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetSynchronizationPointOperationCompleted);
            }
            this.InvokeAsync("SetSynchronizationPoint", new object[] {
                        ProfileToken}, this.SetSynchronizationPointOperationCompleted, userState);
        }
        
        private void OnSetSynchronizationPointOperationCompleted(object arg) {
            if ((this.setSynchronizationPointCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.setSynchronizationPointCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetSnapshotUri", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Uri", DataType="anyURI")]
        public string GetSnapshotUri(string ProfileToken) {
            object[] results = this.Invoke("GetSnapshotUri", new object[] {
                        ProfileToken});
            return ((string)(results[0]));
        }
        
        public System.IAsyncResult BeginGetSnapshotUri(string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetSnapshotUri", new object[] {
                        ProfileToken}, callback, asyncState);
        }
        
        public string EndGetSnapshotUri(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }
        
        public void GetSnapshotUriAsync(string ProfileToken) {
            this.GetSnapshotUriAsync(ProfileToken, null);
        }
        
        public void GetSnapshotUriAsync(string ProfileToken, object userState) {
            if ((this.GetSnapshotUriOperationCompleted == null)) {
                this.GetSnapshotUriOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetSnapshotUriOperationCompleted);
            }
            this.InvokeAsync("GetSnapshotUri", new object[] {
                        ProfileToken}, this.GetSnapshotUriOperationCompleted, userState);
        }
        
        private void OnGetSnapshotUriOperationCompleted(object arg) {
            if ((this.getSnapshotUriCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getSnapshotUriCompleted(this, new GetSnapshotUriCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetVideoSourceModes", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("VideoSourceModes")]
        public VideoSourceMode[] GetVideoSourceModes(string VideoSourceToken) {
            object[] results = this.Invoke("GetVideoSourceModes", new object[] {
                        VideoSourceToken});
            return ((VideoSourceMode[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetVideoSourceModes(string VideoSourceToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetVideoSourceModes", new object[] {
                        VideoSourceToken}, callback, asyncState);
        }
        
        public VideoSourceMode[] EndGetVideoSourceModes(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((VideoSourceMode[])(results[0]));
        }
        
        public void GetVideoSourceModesAsync(string VideoSourceToken) {
            this.GetVideoSourceModesAsync(VideoSourceToken, null);
        }
        
        public void GetVideoSourceModesAsync(string VideoSourceToken, object userState) {
            if ((this.GetVideoSourceModesOperationCompleted == null)) {
                this.GetVideoSourceModesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetVideoSourceModesOperationCompleted);
            }
            this.InvokeAsync("GetVideoSourceModes", new object[] {
                        VideoSourceToken}, this.GetVideoSourceModesOperationCompleted, userState);
        }
        
        private void OnGetVideoSourceModesOperationCompleted(object arg) {
            if ((this.getVideoSourceModesCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getVideoSourceModesCompleted(this, new GetVideoSourceModesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/SetVideoSourceMode", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Reboot")]
        public bool SetVideoSourceMode(string VideoSourceToken, string VideoSourceModeToken) {
            object[] results = this.Invoke("SetVideoSourceMode", new object[] {
                        VideoSourceToken,
                        VideoSourceModeToken});
            return ((bool)(results[0]));
        }
        
        public System.IAsyncResult BeginSetVideoSourceMode(string VideoSourceToken, string VideoSourceModeToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetVideoSourceMode", new object[] {
                        VideoSourceToken,
                        VideoSourceModeToken}, callback, asyncState);
        }
        
        public bool EndSetVideoSourceMode(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((bool)(results[0]));
        }
        
        public void SetVideoSourceModeAsync(string VideoSourceToken, string VideoSourceModeToken) {
            this.SetVideoSourceModeAsync(VideoSourceToken, VideoSourceModeToken, null);
        }
        
        public void SetVideoSourceModeAsync(string VideoSourceToken, string VideoSourceModeToken, object userState) {
            if ((this.SetVideoSourceModeOperationCompleted == null)) {
                this.SetVideoSourceModeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetVideoSourceModeOperationCompleted);
            }
            this.InvokeAsync("SetVideoSourceMode", new object[] {
                        VideoSourceToken,
                        VideoSourceModeToken}, this.SetVideoSourceModeOperationCompleted, userState);
        }
        
        private void OnSetVideoSourceModeOperationCompleted(object arg) {
            if ((this.setVideoSourceModeCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.setVideoSourceModeCompleted(this, new SetVideoSourceModeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetOSDs", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("OSDs")]
        public OSDConfiguration[] GetOSDs(string OSDToken, string ConfigurationToken) {
            object[] results = this.Invoke("GetOSDs", new object[] {
                        OSDToken,
                        ConfigurationToken});
            return ((OSDConfiguration[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetOSDs(string OSDToken, string ConfigurationToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetOSDs", new object[] {
                        OSDToken,
                        ConfigurationToken}, callback, asyncState);
        }
        
        public OSDConfiguration[] EndGetOSDs(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((OSDConfiguration[])(results[0]));
        }
        
        public void GetOSDsAsync(string OSDToken, string ConfigurationToken) {
            this.GetOSDsAsync(OSDToken, ConfigurationToken, null);
        }
        
        public void GetOSDsAsync(string OSDToken, string ConfigurationToken, object userState) {
            if ((this.GetOSDsOperationCompleted == null)) {
                this.GetOSDsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetOSDsOperationCompleted);
            }
            this.InvokeAsync("GetOSDs", new object[] {
                        OSDToken,
                        ConfigurationToken}, this.GetOSDsOperationCompleted, userState);
        }
        
        private void OnGetOSDsOperationCompleted(object arg) {
            if ((this.getOSDsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getOSDsCompleted(this, new GetOSDsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/GetOSDOptions", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("OSDOptions")]
        public OSDConfigurationOptions GetOSDOptions(string ConfigurationToken) {
            object[] results = this.Invoke("GetOSDOptions", new object[] {
                        ConfigurationToken});
            return ((OSDConfigurationOptions)(results[0]));
        }
        
        public System.IAsyncResult BeginGetOSDOptions(string ConfigurationToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetOSDOptions", new object[] {
                        ConfigurationToken}, callback, asyncState);
        }
        
        public OSDConfigurationOptions EndGetOSDOptions(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((OSDConfigurationOptions)(results[0]));
        }
        
        public void GetOSDOptionsAsync(string ConfigurationToken) {
            this.GetOSDOptionsAsync(ConfigurationToken, null);
        }
        
        public void GetOSDOptionsAsync(string ConfigurationToken, object userState) {
            if ((this.GetOSDOptionsOperationCompleted == null)) {
                this.GetOSDOptionsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetOSDOptionsOperationCompleted);
            }
            this.InvokeAsync("GetOSDOptions", new object[] {
                        ConfigurationToken}, this.GetOSDOptionsOperationCompleted, userState);
        }
        
        private void OnGetOSDOptionsOperationCompleted(object arg) {
            if ((this.getOSDOptionsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getOSDOptionsCompleted(this, new GetOSDOptionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/SetOSD", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetOSD(OSDConfiguration OSD) {
            this.Invoke("SetOSD", new object[] {
                        OSD});
        }
        
        public System.IAsyncResult BeginSetOSD(OSDConfiguration OSD, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetOSD", new object[] {
                        OSD}, callback, asyncState);
        }
        
        public void EndSetOSD(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void SetOSDAsync(OSDConfiguration OSD) {
            this.SetOSDAsync(OSD, null);
        }
        
        public void SetOSDAsync(OSDConfiguration OSD, object userState) {
            if ((this.SetOSDOperationCompleted == null)) {
                this.SetOSDOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetOSDOperationCompleted);
            }
            this.InvokeAsync("SetOSD", new object[] {
                        OSD}, this.SetOSDOperationCompleted, userState);
        }
        
        private void OnSetOSDOperationCompleted(object arg) {
            if ((this.setOSDCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.setOSDCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/CreateOSD", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("OSDToken")]
        public string CreateOSD(OSDConfiguration OSD) {
            object[] results = this.Invoke("CreateOSD", new object[] {
                        OSD});
            return ((string)(results[0]));
        }
        
        public System.IAsyncResult BeginCreateOSD(OSDConfiguration OSD, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("CreateOSD", new object[] {
                        OSD}, callback, asyncState);
        }
        
        public string EndCreateOSD(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }
        
        public void CreateOSDAsync(OSDConfiguration OSD) {
            this.CreateOSDAsync(OSD, null);
        }
        
        public void CreateOSDAsync(OSDConfiguration OSD, object userState) {
            if ((this.CreateOSDOperationCompleted == null)) {
                this.CreateOSDOperationCompleted = new System.Threading.SendOrPostCallback(this.OnCreateOSDOperationCompleted);
            }
            this.InvokeAsync("CreateOSD", new object[] {
                        OSD}, this.CreateOSDOperationCompleted, userState);
        }
        
        private void OnCreateOSDOperationCompleted(object arg) {
            if ((this.createOSDCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.createOSDCompleted(this, new CreateOSDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver20/media/wsdl/DeleteOSD", RequestNamespace="http://www.onvif.org/ver20/media/wsdl", ResponseNamespace="http://www.onvif.org/ver20/media/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void DeleteOSD(string OSDToken) {
            this.Invoke("DeleteOSD", new object[] {
                        OSDToken});
        }
        
        public System.IAsyncResult BeginDeleteOSD(string OSDToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("DeleteOSD", new object[] {
                        OSDToken}, callback, asyncState);
        }
        
        public void EndDeleteOSD(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void DeleteOSDAsync(string OSDToken) {
            this.DeleteOSDAsync(OSDToken, null);
        }
        
        public void DeleteOSDAsync(string OSDToken, object userState) {
            if ((this.DeleteOSDOperationCompleted == null)) {
                this.DeleteOSDOperationCompleted = new System.Threading.SendOrPostCallback(this.OnDeleteOSDOperationCompleted);
            }
            this.InvokeAsync("DeleteOSD", new object[] {
                        OSDToken}, this.DeleteOSDOperationCompleted, userState);
        }
        
        private void OnDeleteOSDOperationCompleted(object arg) {
            if ((this.deleteOSDCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.deleteOSDCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        public new void CancelAsync(object userState) {
            base.CancelAsync(userState);
        }
    }
}
