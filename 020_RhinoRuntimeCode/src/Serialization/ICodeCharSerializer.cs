using Rhino.Runtime.Code.Storage;
using System.Text;

namespace Rhino.Runtime.Code.Serialization
{
	/// <summary>
	/// Exposes a code serializer for serializing string/character based types into the majority of languages.
	/// Block based codes avoid this interface usage in lieu of there binary equivlanets. @see <see cref="ICodeBinarySerializer"/>.
	/// </summary>
	public interface ICodeCharSerializer : ICodeSerializer
	{
		/// <summary>
		/// Text-based counterpart of the binary serializer. The encoding is chosen by the caller.
		/// </summary>
		StorageCharData Serialize(Code code, Encoding encoding);
		/// <summary>
		/// Fills the given code object in place instead of returning a new one.
		/// </summary>
		void Deserialize(StorageCharData data, Code code);
		/// <summary>
		/// Reports whether the stored data corresponds to the given code.
		/// </summary>
		bool Matches(StorageCharData data, Code code);
	}
}
