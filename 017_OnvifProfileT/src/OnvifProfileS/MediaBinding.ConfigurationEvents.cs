/*
 * Declares completion events on MediaBinding for removing a metadata configuration, deleting a
 * profile, and getting, listing, finding compatible and setting video source, video encoder, audio
 * source, audio encoder, video analytics and metadata configurations. Each event has explicit add
 * and remove accessors that apply += and -= to one two-letter member, from hv through iv. Each
 * member serves a single event. The accessors only keep or drop subscriptions, and no event is
 * raised in this file.
 */
namespace OnvifProfileS {
    using System.Xml.Serialization;
    using System.Web.Services.Protocols;
    using System.Xml.Schema;
    using Microsoft.Web.Services3;
    using Microsoft.Web.Services3.Messaging;
    using System.Web.Services;

    public partial class MediaBinding : cOnvifClientProtocol {

        /// <summary>
        /// Add and remove both go to hv; because they share a member, -= through this event can
        /// undo a += made through it.
        /// </summary>
        public event RemoveMetadataConfigurationCompletedEventHandler RemoveMetadataConfigurationCompleted {
            add { hv += value; }
            remove { hv -= value; }
        }

        public event DeleteProfileCompletedEventHandler DeleteProfileCompleted {
            add { hw += value; }
            remove { hw -= value; }
        }

        /// <summary>
        /// The list form GetVideoSourceConfigurations uses hx, while the single form
        /// GetVideoSourceConfiguration further down uses id, so the two calls never share
        /// subscriptions.
        /// </summary>
        public event GetVideoSourceConfigurationsCompletedEventHandler GetVideoSourceConfigurationsCompleted {
            add { hx += value; }
            remove { hx -= value; }
        }

        public event GetVideoEncoderConfigurationsCompletedEventHandler GetVideoEncoderConfigurationsCompleted {
            add { hy += value; }
            remove { hy -= value; }
        }

        public event GetAudioSourceConfigurationsCompletedEventHandler GetAudioSourceConfigurationsCompleted {
            add { hz += value; }
            remove { hz -= value; }
        }

        public event GetAudioEncoderConfigurationsCompletedEventHandler GetAudioEncoderConfigurationsCompleted {
            add { ia += value; }
            remove { ia -= value; }
        }

        public event GetVideoAnalyticsConfigurationsCompletedEventHandler GetVideoAnalyticsConfigurationsCompleted {
            add { ib += value; }
            remove { ib -= value; }
        }

        public event GetMetadataConfigurationsCompletedEventHandler GetMetadataConfigurationsCompleted {
            add { ic += value; }
            remove { ic -= value; }
        }

        /// <summary>
        /// The singular Get events run from id to ij in the same source, encoder, analytics and
        /// metadata order as the plural ones from hx to ic.
        /// </summary>
        public event GetVideoSourceConfigurationCompletedEventHandler GetVideoSourceConfigurationCompleted {
            add { id += value; }
            remove { id -= value; }
        }

        public event GetVideoEncoderConfigurationCompletedEventHandler GetVideoEncoderConfigurationCompleted {
            add { ie += value; }
            remove { ie -= value; }
        }

        public event GetAudioSourceConfigurationCompletedEventHandler GetAudioSourceConfigurationCompleted {
            add { ig += value; }
            remove { ig -= value; }
        }

        public event GetAudioEncoderConfigurationCompletedEventHandler GetAudioEncoderConfigurationCompleted {
            add { ih += value; }
            remove { ih -= value; }
        }

        public event GetVideoAnalyticsConfigurationCompletedEventHandler GetVideoAnalyticsConfigurationCompleted {
            add { ii += value; }
            remove { ii -= value; }
        }

        public event GetMetadataConfigurationCompletedEventHandler GetMetadataConfigurationCompleted {
            add { ij += value; }
            remove { ij -= value; }
        }

        /// <summary>
        /// The Compatible events run from ik to iq in a different order: video encoder first, then
        /// video source, audio encoder, audio source, analytics and metadata.
        /// </summary>
        public event GetCompatibleVideoEncoderConfigurationsCompletedEventHandler GetCompatibleVideoEncoderConfigurationsCompleted {
            add { ik += value; }
            remove { ik -= value; }
        }

        public event GetCompatibleVideoSourceConfigurationsCompletedEventHandler GetCompatibleVideoSourceConfigurationsCompleted {
            add { il += value; }
            remove { il -= value; }
        }

        public event GetCompatibleAudioEncoderConfigurationsCompletedEventHandler GetCompatibleAudioEncoderConfigurationsCompleted {
            add { im += value; }
            remove { im -= value; }
        }

        public event GetCompatibleAudioSourceConfigurationsCompletedEventHandler GetCompatibleAudioSourceConfigurationsCompleted {
            add { io += value; }
            remove { io -= value; }
        }

        public event GetCompatibleVideoAnalyticsConfigurationsCompletedEventHandler GetCompatibleVideoAnalyticsConfigurationsCompleted {
            add { ip += value; }
            remove { ip -= value; }
        }

        public event GetCompatibleMetadataConfigurationsCompletedEventHandler GetCompatibleMetadataConfigurationsCompleted {
            add { iq += value; }
            remove { iq -= value; }
        }

        /// <summary>
        /// The four Set events close the list with ir, it, iu and iv; an event added here would
        /// need a member that none of the others uses.
        /// </summary>
        public event SetVideoSourceConfigurationCompletedEventHandler SetVideoSourceConfigurationCompleted {
            add { ir += value; }
            remove { ir -= value; }
        }

        public event SetVideoEncoderConfigurationCompletedEventHandler SetVideoEncoderConfigurationCompleted {
            add { it += value; }
            remove { it -= value; }
        }

        public event SetAudioSourceConfigurationCompletedEventHandler SetAudioSourceConfigurationCompleted {
            add { iu += value; }
            remove { iu -= value; }
        }

        public event SetAudioEncoderConfigurationCompletedEventHandler SetAudioEncoderConfigurationCompleted {
            add { iv += value; }
            remove { iv -= value; }
        }
    }
}
