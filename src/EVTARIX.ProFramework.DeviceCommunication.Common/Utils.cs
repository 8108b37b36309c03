using System;
using System.Text;
using System.Text.RegularExpressions;
namespace EVTARIX.ProFramework.DeviceCommunication.Common
{
	/// <summary>
	/// The Utils class. 
	/// Used by all of DeviceCommunication.
	/// </summary>
    public static class Utils
	{
		/// <summary>
		/// Convert from a byte array to Decimal formated string.
		/// </summary>
		/// <param name="bytes">byte array to convert.</param>
		/// <returns>Decimal formated string.</returns>
		public static String ToDecString(byte[] bytes) {
			// The bytes are one unsigned number, least significant byte first: {0x34, 0x12} gives
			// "4660". The zero byte added at the top keeps BigInteger from reading a sign.
			byte[] unsigned = new byte[bytes.Length + 1];
			bytes.CopyTo(unsigned, 0);
			return(new System.Numerics.BigInteger(unsigned).ToString());
		}
		/// <summary>
		/// Convert from a byte array to Hex formated string.
		/// </summary>
		/// <param name="bytes">byte array to convert.</param>
		/// <returns>Hex formated string.</returns>
		public static String ToHexString(byte[] bytes) {
            StringBuilder sb = new StringBuilder();
            // Two uppercase hex digits per byte, e.g. {0x0A, 0xFF} gives "0AFF"; a null array
            // throws.
            for (int i = 0; i < bytes.Length; i++) {
                sb.Append(bytes[i].ToString("X2"));
			}
			return(sb.ToString());
		}

		/// <summary>
		/// Convert from a byte to Binary formated string.
		/// </summary>
		/// <param name="value">byte to convert.</param>
		/// <returns>Binary formated string.</returns>
		public static String ToBitString(byte value) {
			string bitString = Convert.ToString(value,2);
			return(bitString.PadLeft(8,'0'));
		}

		/// <summary>
		/// Convert from a binary string to a byte.
		/// </summary>
		/// <param name="bitString">Binary string.</param>
		/// <returns>byte.</returns>
		public static Byte ToByte(String bitString) {
            // Leading zeros carry no value; the trim keeps the loop to the significant bits.
            bitString = bitString.TrimStart('0');
			byte b = 0;
			// Walks from the rightmost character, which is bit 0. More than 8 significant bits
			// overflow and are dropped by the byte cast; any character other than '1' counts as 0.
			for (byte i=0; i<bitString.Length; i++){
				b |= (byte)(bitString[bitString.Length-i-1] == '1'? 1<<i : 0);
			}
			return(b);
		}

		/// <summary>
		/// Convert from a binary string to a byte array.
		/// Right justified. Left padding.
		/// </summary>
		/// <param name="bitString">Binary string.</param>
		/// <returns>byte array.</returns>
		public static Byte[] FromBitStringToByteArray(String bitString) {
            // Padded on the left to whole bytes, at least one: "1" + 8 zeros becomes {0x00, 0x01}.
            bitString = bitString.PadLeft(Math.Max(8, (bitString.Length + 7) / 8 * 8),'0');
			Int32 qty = bitString.Length / 8;
			Byte[] byteArray = new Byte[qty];
			for (int i=0; i< qty; i++){
                // Byte 0 is the rightmost octet, so the result is least significant byte first:
                // "0000000100000010" gives {0x02, 0x01}.
                string octect = bitString.Substring(bitString.Length - 8 * (i + 1), 8);
				byteArray[i] = ToByte(octect);
			}
			return(byteArray);
		}
		/// <summary>
		/// Convert from a binary string to a byte array.
		/// Left Justified with padding on the right.
		/// Default Method.
		/// </summary>
		/// <param name="bitString">Binary string.</param>
		/// <returns>byte array.</returns>
		public static Byte[] FromBitStringToReverseByteArray(String bitString) {
			// A short string is padded on the right, so "1" gives {0x80}.
			bitString = bitString.PadRight(8,'0');
			Int32 qty = bitString.Length / 8;
			Byte[] byteArray = new Byte[qty];
			for (int i=0; i< qty; i++){
				// Octets are taken left to right: "0000000100000010" gives {0x01, 0x02}, and
				// trailing bits beyond a full byte are dropped.
				string octect = bitString.Substring(8*i, 8);
				byteArray[i] = ToByte(octect);
			}
			return(byteArray);
		}

		/// <summary>
		/// Convert from a UInt16 to Binary formated string.
		/// </summary>
		/// <param name="value">UInt16 to convert.</param>
		/// <returns>Binary formated string.</returns>
		public static String ToBitString(UInt16 value) {
			// Widening avoids the sign issues of the short overloads; 5 gives 16 bits ending
			// "101".
			string bitString = Convert.ToString((int)value, 2);
			return(bitString.PadLeft(16,'0'));
		}
		/// <summary>
		/// Convert from a UInt32 to Binary formated string.
		/// </summary>
		/// <param name="value">UInt32 to convert.</param>
		/// <returns>Binary formated string.</returns>
		public static String ToBitString(UInt32 value) {
			// Widening to long keeps values of 2^31 and above positive, so no minus sign appears.
			string bitString = Convert.ToString((long)value,2);
			return(bitString.PadLeft(32,'0'));
		}
		/// <summary>
		/// Convert from an Int32 to Binary formated string.
		/// </summary>
		/// <param name="value">Int32 to convert.</param>
		/// <returns>Binary formated string.</returns>
		public static String ToBitString(Int32 value) {
			// Negative values already give 32 characters, so the pad only affects non-negative
			// values.
			string bitString = Convert.ToString(value,2);
			return(bitString.PadLeft(32,'0'));
		}

		/// <summary>
		/// Convert from a byte to Binary formated string.
		/// </summary>
		/// <param name="value">byte to convert.</param>
		/// <param name="numberOfBits">Number of bytes to pad to.</param>
		/// <returns>Binary formated string.</returns>
		public static String ToBitString(byte value, Int32 numberOfBits) {
			string result = ToBitString(value);
			// Keeps the rightmost numberOfBits bits: (5, 3) gives "101". A numberOfBits above the
			// padded width makes the start index negative and throws.
			return(result.Substring(result.Length-numberOfBits));
		}
		/// <summary>
		/// Convert from a UInt16 to Binary formated string.
		/// </summary>
		/// <param name="value">UInt16 to convert.</param>
		/// <param name="numberOfBits">Number of bytes to pad to.</param>
		/// <returns>Binary formated string.</returns>
		public static String ToBitString(UInt16 value, Int32 numberOfBits) {
			string result = ToBitString(value);
			return(result.Substring(result.Length-numberOfBits));
		}
		/// <summary>
		/// Convert from a UInt32 to Binary formated string.
		/// </summary>
		/// <param name="value">UInt32 to convert.</param>
		/// <param name="numberOfBits">Number of bytes to pad to.</param>
		/// <returns>Binary formated string.</returns>
		public static String ToBitString(UInt32 value, Int32 numberOfBits) {
			string result = ToBitString(value);
			return(result.Substring(result.Length-numberOfBits));
		}


		/// <summary>
		/// Convert from a byte array to Binary formated string.
		/// </summary>
		/// <param name="bytes">bytes to convert.</param>
		/// <returns>Binary formated string.</returns>
        public static String ToBitString(byte[] bytes)
        {
            // The capacity is bytes.Length, though the result holds eight characters per byte; the
            // builder simply grows.
            StringBuilder result = new StringBuilder(bytes.Length);
            for (Int64 i = 0; i < bytes.Length; i++) {
                result.Append(ToBitString(bytes[i]));
			}
			return(result.ToString());
		}
		/// <summary>
		/// Convert from a byte array to Binary formated string.
		/// </summary>
		/// <param name="bytes">bytes to convert.</param>
		/// <param name="numberOfBits">Number of bytes to pad to.</param>
		/// <returns>Binary formated string.</returns>
		public static String ToBitString(byte[] bytes, Int32 numberOfBits) {
			string result = ToBitString(bytes);
			return(result.Substring(result.Length-numberOfBits));
		}

		/// <summary>
		/// Convert from a hex string to a byte array.
		/// </summary>
		/// <param name="HexString">String to convert.</param>
		/// <returns>byte array.</returns>
		public static Byte[] ToByteArray(String HexString) {
			Byte[] rawBytes = null;
			if (HexString != null && HexString.Length != 0) {
				Int32 len = HexString.Length;
				// An odd length throws in Substring on the last pair; a null or empty input
				// returns null, not an empty array.
				rawBytes = new Byte[len/2];
				for (Int32 i=0; i<len; i+=2){
					rawBytes[i/2] = Convert.ToByte(HexString.Substring(i,2),16);
				}
			}
			return(rawBytes);
		}
		/// <summary>
		/// Are two byte arrays equal?.
		/// </summary>
		/// <param name="left">left side byte array to test.</param>
		/// <param name="right">Right side byte array to test</param>
		/// <returns>True if both arrays hold the same bytes.</returns>
		public static bool AreEqual(byte[] left, byte[] right) {
			// Throws on a null argument instead of returning false.
			if (left.Length != right.Length) {
				return(false);
			}
			for (int i = 0; i < left.Length; i++) {
				if (left[i] != right[i]) {
					return(false);
				}
			}
			return(true);
		}/// <summary>
		 /// Convert byte array into a 16 bit Word
         /// position 0 is start of word. 
		 /// </summary>
        public static UInt16 RetriveWord(Byte[] bytes, int position)
        {
            // Little-endian word at index position: bytes {0x34, 0x12} at position 0 give 0x1234.
            return (ushort)(bytes[position * 2 + 1] << 8 | bytes[position * 2]);
        }

        /** No exception if not parsable. */
        public static Boolean IsNumber(String text)
        {
            // The '*' also matches an empty string, so "" counts as a number; null throws.
            Regex wholeNumberPattern = new Regex("^[0-9]*$");
            return wholeNumberPattern.IsMatch(text);
        }

	}
}
