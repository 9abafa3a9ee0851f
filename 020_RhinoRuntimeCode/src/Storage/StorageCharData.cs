using System;
using System.Linq;
using System.Text;

using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// Encapsulates storage data as strings instead of raw bytes.
    /// </summary>
    public class StorageCharData : StorageData
    {
        /// <summary>
        /// The default encoding UTF 8.
        /// </summary>
        public static Encoding DefaultEncoding { get; } = Encoding.UTF8;

        /// <summary>
        /// The encoded chars text that is encoded to bytes
        /// with the <see cref="Encoding"/>.
        /// </summary>
        public string Characters { get; }

        /// <summary>
        /// The encoding of storage data
        /// that is used to create and translate data bytes
        /// to and from the original characters text.
        /// </summary>
        public Encoding Encoding { get; }

        #region constructors
        /// <summary>
        /// Returns a new instance of <see cref="StorageCharData"/>. 
        /// </summary>
        /// <param name="chars">The encoded chars text that is encoded to bytes with <paramref name="encoding"/>.</param>
        /// <param name="encoding">The encoding to use instead of the default encoding UTF8.</param>
        public StorageCharData(string chars, Encoding encoding = default)
            : base(GetBytes(chars, encoding ?? DefaultEncoding))
        {
            // Bytes come from encoding chars, so Signature reflects the encoded form.
            // Encoding.GetBytes throws for null chars.
            Encoding = encoding ?? DefaultEncoding;
            Characters = chars;
        }

        /// <summary>
        /// Returns a new copy of the provided <see cref="StorageCharData"/>. 
        /// </summary>
        /// <param name="charData">The encoded chars text that is encoded to bytes with <see cref="Encoding"/>.</param>
        public StorageCharData(StorageCharData charData)
            : base(charData)
        {
            // The copy shares the source's Bytes and Signature.
            Encoding = charData.Encoding ?? DefaultEncoding;
            Characters = charData.Characters;
        }

        /// <summary>
        /// Returns a new instance of <see cref="StorageCharData"/>. 
        /// </summary>
        /// <param name="bytes">The source data bytes that are decoded to chars with the encoding.</param>
        /// <param name="encoding">The encoding to use instead of attempted detection of data encoding or the default encoding UTF8.</param>
        public StorageCharData(byte[] bytes, Encoding encoding = default)
            : base(bytes)
        {
            // An explicit encoding wins. Otherwise it is detected from the bytes, falling back to
            // UTF-8, and Characters is decoded from the same stored bytes.
            Encoding = encoding ?? bytes.GetEncoding(DefaultEncoding);
            Characters = GetCharacters(Bytes, Encoding);
        }

        /// <summary>
        /// Returns a new instance of <see cref="StorageCharData"/> with the provided bytes data
        /// as the data source to decode the characters of the specified encoding (or UTF8).
        /// </summary>
        /// <param name="data">The source data bytes that are decoded to chars with the encoding.</param>
        /// <param name="encoding">The encoding to use instead of attempted detection of data encoding or the default encoding UTF8.</param>
        public StorageCharData(StorageData data, Encoding encoding = default)
            : this(data.Bytes, encoding)
        {
        }
        #endregion

        #region methods
        public TextSize MeasureSize()
        {
            // Height is the number of lines returned. Width is the longest line after trimming its
            // line ending.
            var lines = Characters.ToLines(true);
            return new TextSize(lines.Length, lines.Select(l => l.TrimEndNewLine().Length).Max());
        }

        /// <summary>
        /// Remove any <see cref="Encoding.Preamble"/> from the start of <see cref="StorageData.Bytes"/>.
        /// </summary>
        public StorageCharData WithoutBOM() => new(Characters.Length > 0 && Characters[0] == '\uFEFF' ? Characters.Substring(1) : Characters, Encoding switch
        {
            // The detected mark encodings write their mark on encode, so their plain forms are used.
            TextExtensions.UTF7BOMEncoding => Encoding.UTF7,
            TextExtensions.UTF8BOMEncoding => Encoding.UTF8,
            TextExtensions.UTF16LEBOMEncoding => Encoding.Unicode,
            TextExtensions.UTF16BEBOMEncoding => Encoding.BigEndianUnicode,
            TextExtensions.UTF32LEBOMEncoding => Encoding.UTF32,
            TextExtensions.UTF32BEBOMEncoding => new UTF32Encoding(bigEndian: true, byteOrderMark: false),
            _ => Encoding
        });
        #endregion

        #region Encode / Decode Helpers
        /// <summary>
        /// Converts a string into a base 64 string with the default encoding.
        /// </summary>
        public static string ToBase64(string data)
        {
            // Encodes as UTF-8 before base64. The overload below uses the stored bytes in whatever
            // encoding they hold.
            return Convert.ToBase64String(GetBytes(data, DefaultEncoding));
        }

        /// <summary>
        /// Converts the data bytes into a base 64 string.
        /// </summary>
        public static string ToBase64(StorageCharData data)
        {
            return Convert.ToBase64String(data.Bytes);
        }

        /// <summary>
        /// Converts from base 64 chars to chars. 
        /// </summary>
        /// <returns>Returns the base 64 chars assosiated text with the encoding (or <see cref="DefaultEncoding"/>).</returns>
        public static string StringFromBase64Chars(string base64Chars, Encoding encoding = default)
        {
            // Throws FormatException for input that is not valid base64.
            var data = Convert.FromBase64String(base64Chars);
            return (encoding ?? DefaultEncoding).GetString(data);
        }

        /// <summary>
        /// Converts from base 64 chars to <see cref="StorageCharData"/>. 
        /// </summary>
        /// <returns>Returns the base 64 chars as <see cref="StorageCharData"/> with the <see cref="Encoding"/> (or from <paramref name="encoding"/>).</returns>
        public static StorageCharData FromBase64Chars(string base64Chars, Encoding encoding = default)
        {
            // A null encoding means the encoding is detected from the decoded bytes.
            return new StorageCharData(Convert.FromBase64String(base64Chars), encoding);
        }

        public static byte[] GetBytes(string chars, Encoding encoding = default)
        {
            return (encoding ?? DefaultEncoding).GetBytes(chars);
        }

        /// <summary>
        /// Retrieves characters from <paramref name="bytes"/> according to
        /// the encoding or <see cref="DefaultEncoding"/> if none can be detected or is specified.
        /// </summary>
        public static string GetCharacters(byte[] bytes, Encoding encoding = default)
        {
            // Order is explicit encoding, then detection, then UTF-8.
            encoding = encoding ?? GetEncoding(bytes) ?? DefaultEncoding;
            return encoding.GetString(bytes);
        }

        /// <summary>
        /// Retrieves characters from <see cref="StorageData.Bytes"/> according to
        /// the encoding specified or <see cref="DefaultEncoding"/>.
        /// </summary>
        public static string GetCharacters(StorageData data, Encoding encoding = default)
        {
            return GetCharacters(data.Bytes, encoding);
        }

        /// <summary>
        /// Attempt to detect data byte encoding.
        /// </summary>
        /// <returns>Returns the detected encoding or the <see cref="DefaultEncoding"/> if none can be detected.</returns>
        public static Encoding GetEncoding(byte[] bytes)
        {
            return bytes.GetEncoding(DefaultEncoding);
        }

        public static Encoding GetEncoding(StorageData data) => GetEncoding(data.Bytes);
        #endregion

        #region Signature
        public static string ComputeSignature(string chars)
        {
            // Hashes UTF-8 bytes, so it matches Signature only for data that was encoded as UTF-8.
            return ComputeSignature(GetBytes(chars, Encoding.UTF8));
        }
        #endregion
    }
}
