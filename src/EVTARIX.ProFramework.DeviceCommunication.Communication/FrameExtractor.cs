/*
 * Decodes fixed-length device frames into named commands and encodes commands back into raw bytes,
 * using frame templates loaded from one XML file. Init must run first, because it fills the
 * name-keyed dictionary used by ConvertToRawData and the header-keyed one used by
 * CheckFrameStream. CheckFrameStream walks a caller-owned byte list and hands each FrameLength
 * window to IsMatch. Results and failures leave through the CommandReceived and
 * FrameExtractorErrorReceived events, whose handlers run synchronously on the calling thread.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EVTARIX.ProFramework.DeviceCommunication.Common;
using EVTARIX.ProFramework.DeviceCommunication.Common.Collections;

namespace EVTARIX.ProFramework.DeviceCommunication.Communication
{
    public class FrameExtractor : IFrameExtractor
    {
        private string _frameTemplateFileName;

        /// <summary>
        /// Size in bytes of every incoming frame; CheckFrameStream only examines windows of exactly
        /// this many bytes.
        /// </summary>
        private int _FrameLength;
        #region Properties
        public string FrameTemplateFileName
        {
            get { return _frameTemplateFileName; }
            set { _frameTemplateFileName = value; }
        }
        public int FrameLength
        {
            get { return _FrameLength; }
            set { _FrameLength = value; }
        }
        #endregion

        #region Dictionaries
        private NameDataFrameTemplateDictionary _frameByNames;
        private HeaderDataFrameTemplateDictionary _frameByHeaders;
        #endregion

        #region read commands from files to collections
        /// <summary>
        /// Any load failure is wrapped in an ApplicationException; until the dictionaries are
        /// loaded, decoding a frame or encoding a command throws.
        /// </summary>
        public void Init()
        {
            try
            {
                this._frameByNames = new XMLFile<NameDataFrameTemplateDictionary>().Load(_frameTemplateFileName);
                this._frameByHeaders = new XMLFile<HeaderDataFrameTemplateDictionary>().Load(_frameTemplateFileName);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Frame Extractor exception: ", ex);
            }
        }
        #endregion

        #region retrive commands from byte stream
        /// <summary>
        /// Fewer than FrameLength bytes are left in the list for the next call, so the caller must
        /// keep the same list between calls. A window that matches nothing raises one error and
        /// drops only its first byte, so stray bytes are skipped one at a time, each raising its
        /// own error.
        /// </summary>
        public void CheckFrameStream(List<byte> frameList)
        {
            while (frameList.Count >= FrameLength)
            {
                byte[] OneFrameData = new byte[FrameLength];
                frameList.CopyTo(0, OneFrameData, 0, FrameLength);
                string FrameString = Utils.ToHexString(OneFrameData);

                if (IsMatch(FrameString))
                {
                    frameList.RemoveRange(0, FrameLength);
                }
                else
                {
                    OnRaiseFrameExtractorErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Cannot associate recived data with any command.")));
                    frameList.RemoveRange(0, 1);
                }
            }
        }

        /// <summary>
        /// Tries the whole frame string as a header first, then ever shorter prefixes, so the
        /// longest known header wins. A header only counts when the full frame also ends with that
        /// template's footer. The text between header and footer is parsed into parameters, and
        /// CommandReceived is raised before returning true. Example: for AABB0102 the keys tried
        /// are AABB0102, AABB01, AABB and AA; if AABB is a header with footer 02, the data is 01.
        /// </summary>
        private bool IsMatch(string inputHexFrameString)
        {
            string SavedInputHexFrameString = inputHexFrameString;
            while (inputHexFrameString.Length > 0)
            {
                if (this._frameByHeaders.ContainsKey(inputHexFrameString))
                {
                    if (SavedInputHexFrameString.EndsWith(this._frameByHeaders[inputHexFrameString].Footer))
                    {
                        string data = SavedInputHexFrameString.Remove(0, inputHexFrameString.Length);
                        if (this._frameByHeaders[inputHexFrameString].Footer.Length > 0)
                        {
                            data = data.Remove(data.Length - this._frameByHeaders[inputHexFrameString].Footer.Length);
                        }
                        Command command = new Command(this._frameByHeaders[inputHexFrameString].Name, this.RetriveParameters(data, this._frameByHeaders[inputHexFrameString].ParameterDictionary));
                        this.OnRaiseCommandReceived(new DataEventArgs<Command>(command));
                        return true;
                    }
                }
                inputHexFrameString = inputHexFrameString.Remove(inputHexFrameString.Length - 2);
            }
            return false;
        }
        #endregion

        #region command received event
        public event EventHandler<DataEventArgs<Command>> CommandReceived;
        protected virtual void OnRaiseCommandReceived(DataEventArgs<Command> e)
        {
            if (CommandReceived != null)
                CommandReceived(this, e);
        }
        #endregion

        #region frame extractor error event
        public event EventHandler<DataEventArgs<CommunicationError>> FrameExtractorErrorReceived;
        protected virtual void OnRaiseFrameExtractorErrorReceived(DataEventArgs<CommunicationError> e)
        {
            if (FrameExtractorErrorReceived != null)
                FrameExtractorErrorReceived(this, e);
        }

        #endregion

        /// <summary>
        /// Converts the data to a bit string and cuts it into consecutive fields whose widths in
        /// bits are the template values, in the dictionary's key order. Example: eight bits with
        /// widths A=3 and B=5 give A the first three bits and B the last five. Bits past the summed
        /// widths are ignored. A width larger than the bits left makes Substring throw out of
        /// CheckFrameStream.
        /// </summary>
        private Dictionary<string, ParameterValue> RetriveParameters(string frameHexString, Dictionary<string, string> templateParameters) 
        {
            Dictionary<string, ParameterValue> result = new Dictionary<string, ParameterValue>();
            string frameBitString = Utils.ToBitString(Utils.ToByteArray(frameHexString));
            foreach (string parameterName in templateParameters.Keys)
            {
                string bitParameter = frameBitString.Substring(0, Int32.Parse(templateParameters[parameterName]));
                ParameterValue pv = new ParameterValue(bitParameter);
                result.Add(parameterName, pv);
                if (bitParameter.Length == frameBitString.Length)
                {
                    frameBitString = ""; 
                }
                else
                {
                    frameBitString = frameBitString.Remove(0, bitParameter.Length);
                }
            }
            return result;
        }


        /// <summary>
        /// Builds the frame as header bytes, then the template's bit mask with each parameter
        /// placeholder filled in, then footer bytes. An unknown command name, or a mask that is
        /// still not numeric after filling, raises FrameExtractorErrorReceived and returns null.
        /// </summary>
        public byte[] ConvertToRawData(Command command)
        {
            DataFrameTemplate dataTemplate = null;
            if (_frameByNames.ContainsKey(command.Name))
            {
                dataTemplate = _frameByNames[command.Name];
            }
            else
            {
                OnRaiseFrameExtractorErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Command does not exists in the template file. Command: " + command.ToString())));
                return null;
            }

            string bitFrameString = dataTemplate.DataBitMask;
            int parameterBitLength = 0;
            string bitMask = "";
            foreach (string parameterKey in dataTemplate.ParameterDictionary.Keys)
            {
                // A width of Auto takes the command value's own length, so that field is neither
                // padded nor cut.
                if(dataTemplate.ParameterDictionary[parameterKey] == "Auto")
                {
                    parameterBitLength = command.ParameterDictionary[parameterKey].BitStringValue.Length;
                }
                else
                {
                    parameterBitLength = Int32.Parse(dataTemplate.ParameterDictionary[parameterKey]);
                }
                
                // A key containing Ignore is filled with zeros and, unless its width is Auto,
                // needs no value in the command; every other key must be present in
                // command.ParameterDictionary.
                if (parameterKey.Contains("Ignore"))
                {
                    bitMask = new string('0', parameterBitLength);
                }
                else
                {
                    // Pads on the left, then keeps the rightmost bits, so the low-order end
                    // survives: 101 at width 5 becomes 00101, and 110101 at width 4 becomes 0101.
                    bitMask = command.ParameterDictionary[parameterKey].BitStringValue.PadLeft(parameterBitLength, '0');
                    bitMask = bitMask.Substring(bitMask.Length - parameterBitLength);
                }
                // The placeholder is the text key:width exactly as written in the template, for
                // example Gain:8 or Gain:Auto; a placeholder with no template key stays behind and
                // fails the IsNumber check.
                bitFrameString = bitFrameString.Replace(parameterKey + ":" + dataTemplate.ParameterDictionary[parameterKey], bitMask);
            }
            bitFrameString = bitFrameString.Replace("|", "");

            if (!Utils.IsNumber(bitFrameString))
            {
                OnRaiseFrameExtractorErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Frame conversion error. Command: " + command.ToString() + " Conversion result: " + bitFrameString)));
                return null;
            }
            
            // The size counts whole bytes: header length, plus bits divided by 8, plus footer hex
            // characters divided by 2. Example: a 2-byte header, 16 bits and footer FF00 give a
            // 6-byte buffer, with the footer aligned to its end.
            int bitStringLength = bitFrameString.Length / 8;
            int headerLength = (dataTemplate.HexHeader == null ? 0 : dataTemplate.HexHeader.Length);
            int footerLength = (dataTemplate.Footer == null || dataTemplate.Footer == string.Empty ? 0 : dataTemplate.Footer.Length / 2);
            int rawDataBufferSize = headerLength + bitStringLength + footerLength;

            byte[] rawData = new byte[rawDataBufferSize];

            if(dataTemplate.HexHeader != null)
                dataTemplate.HexHeader.CopyTo(rawData, 0);

            if (bitFrameString.Length > 0) 
            {
                byte[] bitStringArray = Utils.FromBitStringToReverseByteArray(bitFrameString);
                bitStringArray.CopyTo(rawData, (dataTemplate.HexHeader == null ? 0 : dataTemplate.HexHeader.Length));
            }
            if (dataTemplate.Footer != null && dataTemplate.Footer != string.Empty)
            {
                byte[] footerArray = Utils.ToByteArray(dataTemplate.Footer);
                footerArray.CopyTo(rawData, rawData.Length - footerArray.Length);
            }
            return rawData;
        }
    }
}
