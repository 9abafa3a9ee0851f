using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// Represents data with an MD5 signature as a <see cref="Encoding.UTF8"/> string.
    /// <br>Use this <see cref="StorageData"/> to contain other considerations on top of bytes alone, such as meta data.</br>
    /// </summary>
    public class StorageData : IEquatable<StorageData>
    {
        /// <summary>
        /// One shared MD5 instance. HashAlgorithm instances are not thread-safe, which is why
        /// ComputeSignature locks.
        /// </summary>
        private static readonly HashAlgorithm s_hasher
            = MD5.Create();

        /// <summary>
        /// Returns an empty <see cref="StorageData"/> with no bytes.
        /// </summary>
        public static StorageData Empty { get; } = new StorageData(Array.Empty<byte>());

        /// <summary>
        /// The data bytes.
        /// </summary>
        public byte[] Bytes { get; }

        /// <summary>
        /// The MD5 hash or empty if no bytes.
        /// </summary>
        public string Signature { get; }

        #region constructors
        /// <summary>
        /// Returns a new instance of <see cref="StorageData"/>. 
        /// </summary>
        public StorageData(byte[] bytes)
        {
            if (bytes is null)
                throw new ArgumentNullException(nameof(bytes));

            // The array is kept by reference. Changing it afterwards leaves Signature describing
            // the old content.
            Bytes = bytes;
            Signature = ComputeSignature(Bytes);
        }

        /// <summary>
        /// Returns a new copy of the provided <see cref="StorageData"/>. 
        /// </summary>
        public StorageData(StorageData data)
        {
            if (data is null)
                throw new ArgumentNullException(nameof(data));

            // The copy shares the same array and signature.
            Bytes = data.Bytes;
            Signature = data.Signature;
        }
        #endregion

        #region methods
        public string ToBase64()
        {
            return ToBase64(this);
        }
        #endregion

        #region Encode / Decode Helpers
        public static string ComputeSignature(byte[] bytes)
        {
            lock (s_hasher)
            {
                // Empty input gives the empty string without hashing. Other input gives the digest
                // bytes decoded as UTF-8 text.
                return bytes.Length == 0 ? string.Empty :
                    Encoding.UTF8.GetString(s_hasher.ComputeHash(bytes));
            }
        }

        public static string ToBase64(byte[] bytes) => Convert.ToBase64String(bytes);
        public static string ToBase64(StorageData data) => ToBase64(data.Bytes);

        public static byte[] BytesFromBase64(string base64Text) => Convert.FromBase64String(base64Text);
        public static StorageData FromBase64(string base64Text)
        {
            return new StorageData(BytesFromBase64(base64Text));
        }

        public static bool IsBase64Encoded(byte[] byteArray)
        {
            var text = Encoding.ASCII.GetString(byteArray);
            // Quick rejects: empty input, a length that is not a multiple of 4, or any space, tab
            // or line break. Example: 6 characters are rejected.
            if (string.IsNullOrEmpty(text) || text.Length % 4 != 0 || text.Contains(" ") || text.Contains("\t") || text.Contains("\r") || text.Contains("\n"))
                return false;

            try
            {
                // Anything that passes is settled by a full decode.
                Convert.FromBase64String(text);
                return true;
            }
            catch (FormatException)
            {
                return false;
            }
        }
        public static bool IsBase64Encoded(StorageData data) => IsBase64Encoded(data.Bytes);
        #endregion

        #region IEquatable
        public static bool operator !=(StorageData left, StorageData right) => !(left == right);
        public static bool operator ==(StorageData left, StorageData right)
        {
            if (left is not null) return left.Equals(right);
            return right is null;
        }

        public virtual bool Equals(StorageData other)
        {
            if (other is null) return false;
            // Equal by signature only, across subclasses and encodings, so all empty data compares
            // equal.
            return Signature == other.Signature;
        }
        public override bool Equals(object obj)
        {
            if (obj is null) return false;
            if (ReferenceEquals(this, obj)) return true;

            return Equals(obj as StorageData);
        }
        public override int GetHashCode()
        {
            // Consistent with Equals because both use Signature.
            return Signature.GetHashCode();
        }
        #endregion
    }
}
