/*
 * Decodes compressed audio samples to raw bytes through a native player, reopening that player
 * whenever the stream's format changes. DecodeAudioSample compares each sample's subtype and size
 * with the values the player was opened for. On a change it calls closecore, stores the new values
 * and calls opencore, which maps the subtype to a decoder mode and records in audiostatus whether
 * Open succeeded. Decoding runs only while audiostatus is true, and the decoded bytes are copied
 * out of native memory into a reused managed array. Close shuts the decoder and disposes the
 * player.
 */
using System;
using System.Runtime.InteropServices;
using belnotec;

namespace telnotro
{
    public class AudioMPEGDecoder
    {
        /// <summary>
        /// Created once in the constructor and opened again on every format change; disposed only
        /// by Close.
        /// </summary>
        private AudioMPEGPlayer audioplayer;
        /// <summary>
        /// audiosubtype and audiosamplesize hold the format the player is currently opened for;
        /// closecore sets both to 0.
        /// </summary>
        private short audiosubtype;
        private int audiosamplesize;
        /// <summary>
        /// True only when the last Open returned NOERROR; false after closecore and for subtypes
        /// that opencore does not open.
        /// </summary>
        private bool audiostatus;
        /// <summary>
        /// Reused output array, reallocated only when the decoded size changes, so its contents are
        /// replaced by the next call.
        /// </summary>
        private byte[] decodeddata;

        public AudioMPEGDecoder()
        {
            audioplayer = new AudioMPEGPlayer();
        }

        public void Close()
        {
            closecore();
            audioplayer.Dispose();
        }

        /// <summary>
        /// Returns null when the player is not open for this format or when nothing was decoded. A
        /// failed or unsupported format is not retried until a sample arrives with a different
        /// subtype or, outside the AAC range, a different size, because only such a change triggers
        /// the reopen.
        /// </summary>
        public byte[] DecodeAudioSample(MediaSample sample)
        {
            bool refreshstatus = false;
            if (sample.mediasubtype != audiosubtype)
            {
                refreshstatus = true;
            }
            if (sample.datasize != audiosamplesize)
            {
                if (sample.mediasubtype < (int)SAMPLEAUDIOSUBTYPE.AAC1 || sample.mediasubtype > (int)SAMPLEAUDIOSUBTYPE.AAC19)
                {
                    // NOTE: the sample size check is skipped for the subtypes in this range,
                    // as there can be really short samples (e.g. 34 bytes)
                    refreshstatus = true;
                }
            }
            if (refreshstatus)
            {
                // need to reopen!
                closecore();
                // Order matters: closecore zeroes the format fields, so the new values are
                // assigned after it and before opencore reads them.
                audiosubtype = sample.mediasubtype;
                audiosamplesize = sample.datasize;
                opencore();
            }
            if (!audiostatus)
            {
                return null;
            }
            long samplepointer = 0;
            int sampledatasize = 0;
            // The native call gets the whole buffer with the payload starting at offset HEADERSIZE
            // and running for datasize minus HEADERSIZE bytes. It returns a native pointer and a
            // length for the decoded data.
            audioplayer.RenderMPEGAudioSampleDec(sample.samplebuffer, sample.datasize - MediaSample.HEADERSIZE, MediaSample.HEADERSIZE, sample.absolutetimestamp, ref samplepointer, ref sampledatasize);
            if (sampledatasize == 0)
            {
                return null;
            }
            if (decodeddata == null || decodeddata.Length != sampledatasize)
            {
                decodeddata = new byte[sampledatasize];
            }
            // Copies the decoded bytes from the player's native memory into the managed array
            // before returning.
            Marshal.Copy(new IntPtr(samplepointer), decodeddata, 0, sampledatasize);
            return decodeddata;
        }

        /// <summary>
        /// Picks a decoder mode from audiosubtype and opens the player with it. The RM8, RA3, DTS
        /// and ADPCM subtypes, and any unlisted subtype, return before Open. That leaves
        /// audiostatus false from the preceding closecore, so their samples decode to null.
        /// </summary>
        private void opencore()
        {
            int decodermode = 0;
            switch ((SAMPLEAUDIOSUBTYPE)audiosubtype)
            {
                case SAMPLEAUDIOSUBTYPE.MPEGLAYER3:
                    decodermode = ACMWRAPPER_OPEN_MODE.ACM_MP3_DECODE;
                    break;
                case SAMPLEAUDIOSUBTYPE.COOK:
                    decodermode = ACMWRAPPER_OPEN_MODE.ACM_COOK_DECODE;
                    break;
                case SAMPLEAUDIOSUBTYPE.ATRC:
                    decodermode = ACMWRAPPER_OPEN_MODE.ACM_ATRC_DECODE;
                    break;
                case SAMPLEAUDIOSUBTYPE.SIPR:
                    decodermode = ACMWRAPPER_OPEN_MODE.ACM_SIPR_DECODE;
                    break;
                case SAMPLEAUDIOSUBTYPE.AAC1:
                case SAMPLEAUDIOSUBTYPE.AAC2:
                case SAMPLEAUDIOSUBTYPE.AAC3:
                case SAMPLEAUDIOSUBTYPE.AAC4:
                case SAMPLEAUDIOSUBTYPE.AAC5:
                case SAMPLEAUDIOSUBTYPE.AAC6:
                case SAMPLEAUDIOSUBTYPE.AAC7:
                case SAMPLEAUDIOSUBTYPE.AAC8:
                case SAMPLEAUDIOSUBTYPE.AAC9:
                case SAMPLEAUDIOSUBTYPE.AAC10:
                case SAMPLEAUDIOSUBTYPE.AAC11:
                case SAMPLEAUDIOSUBTYPE.AAC12:
                case SAMPLEAUDIOSUBTYPE.AAC13:
                case SAMPLEAUDIOSUBTYPE.AAC14:
                case SAMPLEAUDIOSUBTYPE.AAC15:
                case SAMPLEAUDIOSUBTYPE.AAC16:
                case SAMPLEAUDIOSUBTYPE.AAC17:
                case SAMPLEAUDIOSUBTYPE.AAC18:
                case SAMPLEAUDIOSUBTYPE.AAC19:
                    decodermode = ACMWRAPPER_OPEN_MODE.ACM_AAC_DECODE;
                    break;
                case SAMPLEAUDIOSUBTYPE.EAC3:
                    decodermode = ACMWRAPPER_OPEN_MODE.ACM_EAC3_DECODE;
                    break;
                case SAMPLEAUDIOSUBTYPE.RM8:
                case SAMPLEAUDIOSUBTYPE.RA3:
                case SAMPLEAUDIOSUBTYPE.DTS1:
                case SAMPLEAUDIOSUBTYPE.DTS2:
                case SAMPLEAUDIOSUBTYPE.DTS3:
                case SAMPLEAUDIOSUBTYPE.ADPCM_MS:
                case SAMPLEAUDIOSUBTYPE.ADPCM_IMA:
                case SAMPLEAUDIOSUBTYPE.ADPCM_SWF:
                case SAMPLEAUDIOSUBTYPE.ADPCM_YAMAHA:
                case SAMPLEAUDIOSUBTYPE.ADPCM_SONY:
                case SAMPLEAUDIOSUBTYPE.ADPCM_MTAF:
                case SAMPLEAUDIOSUBTYPE.ADPCM_CREATIVE:
                    return;
                case SAMPLEAUDIOSUBTYPE.AC3:
                    decodermode = ACMWRAPPER_OPEN_MODE.ACM_ANY_AC3;
                    break;
                case SAMPLEAUDIOSUBTYPE.WMA2:
                    decodermode = ACMWRAPPER_OPEN_MODE.ACM_WMAV2_DECODE;
                    break;
                default:
                    return;
            }
            int inputdatasize;
            // AC3 opens with an input size of 0. Every other mode gets the payload size of the
            // sample that triggered the reopen, which is the stored size minus HEADERSIZE.
            if (decodermode == ACMWRAPPER_OPEN_MODE.ACM_ANY_AC3)
                inputdatasize = 0; // actual value ignored
            else
                inputdatasize = audiosamplesize - MediaSample.HEADERSIZE;
            int retcode = audioplayer.Open(decodermode, audiosubtype, inputdatasize, 1);
            audiostatus = (retcode == (int)ACMWRAPPER_ERRORS.NOERROR);
        }

        /// <summary>
        /// Closes the player and clears the stored format and status; DecodeAudioSample relies on
        /// the cleared status to return null until opencore succeeds again.
        /// </summary>
        private void closecore()
        {
            audioplayer.Close();
            audiosubtype = 0;
            audiosamplesize = 0;
            audiostatus = false;
        }
    }
}
