/*
 * Writes and reads ILanguageLibrary values as a tagged record. A type string, "source" for
 * LanguageSourceLibrary or "uri" for LanguageStoredLibrary, sits beside a "library" entry holding
 * the library itself.
 */
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Languages
{
    public class LanguageLibrarySerializer : DataSerializer<ILanguageLibrary>
    {
        /// <summary>
        /// Any other library type is not written and gives false.
        /// </summary>
        public override bool TryWrite(IWriter writer, ILanguageLibrary data)
        {
            if (data is LanguageSourceLibrary source)
            {
                writer.WriteString("type", "source");
                writer.Write("library", source);
                return true;
            }
            else if (data is LanguageStoredLibrary stored)
            {
                writer.WriteString("type", "uri");
                writer.Write("library", stored);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Dispatches on the type tag to the matching TryReadLibrary. A missing or unknown tag
        /// returns false with data left null.
        /// </summary>
        public override bool TryRead(IReader reader, out ILanguageLibrary data)
        {
            data = null;

            if (reader.TryReadString("type", out var type))
            {
                switch (type)
                {
                    case "source":
                        return LanguageSourceLibrary.TryReadLibrary(reader.GetReader("library"), out data);

                    case "uri":
                        return LanguageStoredLibrary.TryReadLibrary(reader.GetReader("library"), out data);
                }
            }

            return false;
        }
    }
}
