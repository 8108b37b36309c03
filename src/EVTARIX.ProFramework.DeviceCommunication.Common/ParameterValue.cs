using System;
namespace EVTARIX.ProFramework.DeviceCommunication.Common
{
	/// <summary>
	/// The ParameterValue class. 
	/// Used by the Command feature.
	/// </summary>
	public class ParameterValue
	{
        private string _bitStringValue;
        private byte[] _byteArrayValue;

		/// <summary>
		/// String version fo Value. 
		/// </summary>
        public string BitStringValue{
            get{return (_bitStringValue);}
        }
		/// <summary>
		/// Byte Array version of Value.
		/// </summary>
		public byte[] ByteArrayValue{
			get{return (_byteArrayValue);}
		}

		/// <summary>
		/// Initializes a new instance of the ParameterValue class.
		/// </summary>
		/// <param name="bitString">String representation of Value.</param>
        public ParameterValue(string bitString){
            // Padded on the left to a whole number of bytes: 10 bits become 16.
            _bitStringValue = bitString.PadLeft((bitString.Length + 7) / 8 * 8, '0');
            _byteArrayValue = Utils.FromBitStringToByteArray(bitString);
        }
		/// <summary>
		/// Initializes a new instance of the ParameterValue class.
		/// </summary>
		/// <param name="value">Value to store in parameter.</param>
        public ParameterValue(bool value) { 
            // One byte whose value is 0 or 1, while the bit string holds a single character.
            _byteArrayValue = new byte[] { (byte)(value ? 1 : 0) }; 
            _bitStringValue = (value ? "1" : "0");
        }
		/// <summary>
		/// Initializes a new instance of the ParameterValue class.
		/// </summary>
		/// <param name="value">Value to store in parameter.</param>
        public ParameterValue(byte value) { 
            _byteArrayValue = new byte[] { value }; 
            _bitStringValue = Utils.ToBitString(value);
        }
		/// <summary>
		/// Initializes a new instance of the ParameterValue class.
		/// </summary>
		/// <param name="value">Value to store in parameter.</param>
        public ParameterValue(byte[] value) {
            _byteArrayValue = value;
            _bitStringValue = Utils.ToBitString(value); 
        }
		/// <summary>
		/// Initializes a new instance of the ParameterValue class.
		/// </summary>
		/// <param name="value">Value to store in parameter.</param>
        public ParameterValue(ushort value) { 
            // BitConverter follows the machine's byte order, so on little-endian hosts the low
            // byte comes first, whereas the bit string is written most significant bit first.
            _byteArrayValue = BitConverter.GetBytes(value); 
            _bitStringValue = Utils.ToBitString(value);
        }
		/// <summary>
		/// Initializes a new instance of the ParameterValue class.
		/// </summary>
		/// <param name="value">Value to store in parameter.</param>
        public ParameterValue(uint value) { 
            _byteArrayValue = BitConverter.GetBytes(value);  
            _bitStringValue = Utils.ToBitString(value);
        }
		/// <summary>
		/// Initializes a new instance of the ParameterValue class.
		/// </summary>
		/// <param name="value">Value to store in parameter.</param>
        public ParameterValue(int value) { 
            _byteArrayValue = BitConverter.GetBytes(value);  
            // Padded to 32 bits like the four-byte array; negative values give the two's-complement text.
            _bitStringValue = Utils.ToBitString(value);
        }


		/// <summary>
		/// Outputs a string representation of the object.
		/// </summary>
		/// <returns>Returns String representing object.</returns>
		public override string ToString(){
            return("[Dec: " + Utils.ToDecString(this._byteArrayValue) + 
                " Hex:" + Utils.ToHexString(this._byteArrayValue) +
                " Bin:" + this._bitStringValue + "]");
        }
	}
}
