/*
 * Converts a Code's text to and from StorageCharData and checks whether stored character data
 * still matches that text. The StorageData overloads wrap their data in StorageCharData and
 * forward to the character overloads, and serializing without an encoding uses
 * StorageCharData.DefaultEncoding.
 */
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Serialization
{
    /// <summary>
    /// Serializes and deserializes <see cref="Code"/>.
    /// </summary>
    public class CodeTextSerializer : CodeSerializer, ICodeCharSerializer
    {
        /// <inheritdoc/>
        public StorageCharData Serialize(Code code, System.Text.Encoding encoding)
        {
            return new StorageCharData((string)code.Text, encoding);
        }

        /// <inheritdoc/>
        public void Deserialize(StorageCharData textData, Code code)
        {
            code.Text.Set(textData.Characters);
        }

        /// <inheritdoc/>
        public bool Matches(StorageCharData data, Code code)
        {
            // Null data never matches, so the result is false rather than an exception.
            if (data != null)
            {
                // The current text is re-encoded with the stored data's own encoding so both
                // signatures come from the same encoding.
                return Serialize(code, data.Encoding).Signature == data.Signature; // Includes encoding in signature
            }
            else
            {
                return false;
            }
        }

        /// <inheritdoc/>
        public override StorageData Serialize(Code code)
        {
            return Serialize(code, StorageCharData.DefaultEncoding);
        }

        /// <inheritdoc/>
        public override void Deserialize(StorageData data, Code code)
        {
            Deserialize(new StorageCharData(data), code);
        }

        /// <inheritdoc/>
        public override bool Matches(StorageData data, Code code)
        {
            return Matches(new StorageCharData(data), code);
        }
    }
}
