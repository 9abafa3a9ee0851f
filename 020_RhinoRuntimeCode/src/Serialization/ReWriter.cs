using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Serialization
{
    /// <summary>
    /// Provides the ability to create writers wrapping other writer instances.
    /// </summary>
    public abstract class ReWriter : Writer
    {
        /// <summary>
        /// The underlying writer.
        /// </summary>
        protected IWriter m_writer;

        /// <summary>
        /// Initializes a new instance of the ReWriter class.
        /// </summary>
        /// <param name="writer"></param>
        protected ReWriter(IWriter writer)
        {
            // The field is protected and not readonly, so a derived class may point it at another
            // writer later; every call below reads the field anew, so later writes go to the new
            // target.
            m_writer = writer;
        }

        /// <summary>
        /// Returns a primitive writer wrapping the underlying writer.
        /// </summary>
        /// <typeparam name="T">The type of primitive.</typeparam>
        /// <returns>A new writer.</returns>
        public override IPrimWriter<T> ToPrimitive<T>()
        {
            // This returns the underlying writer's primitive writer unchanged, not one wrapping
            // this object. Writes made through it therefore bypass any override a derived class
            // adds to this wrapper. To intercept them, override this method too.
            return m_writer.ToPrimitive<T>();
        }

        /// <summary>
        /// Returns a primitive array writer wrapping the underlying writer instance.
        /// </summary>
        /// <typeparam name="T">The primitive type.</typeparam>
        /// <returns>A new writer.</returns>
        public override IPrimArrayWriter<T> ToPrimitiveArray<T>()
        {
            // Same as ToPrimitive: the caller gets the underlying writer's array writer directly.
            // A derived class that overrides the Write*Array methods will not see writes made
            // through this result.
            return m_writer.ToPrimitiveArray<T>();
        }

        /// <summary>
        /// Returns a single writer wrapping the underlying writer instance.
        /// </summary>
        /// <typeparam name="T">The type of object.</typeparam>
        /// <returns>A new writer.</returns>
        public override ISingleWriter<T> ToSingle<T>()
        {
            // The ISingleWriter constraint on T is inherited from Writer, so only ISerializable
            // types reach the underlying writer. The returned writer is the underlying one's own,
            // so any interception in this wrapper is skipped.
            return m_writer.ToSingle<T>();
        }

        /// <summary>
        /// Returns an array writer wrapping the underlying writer instance.
        /// </summary>
        /// <typeparam name="T">The type of object.</typeparam>
        /// <returns>A new writer.</returns>
        public override IArrayWriter<T> ToArray<T>()
        {
            // The returned array writer comes straight from the underlying writer, so writes made
            // through it never pass back through this wrapper.
            return m_writer.ToArray<T>();
        }

        /// <summary>
        /// Returns an element writer wrapping the underlying writer instance.
        /// </summary>
        /// <returns></returns>
        public override IElementWriter ToElement()
        {
            // The element writer comes from the underlying writer unchanged. Anything written
            // through it is not seen by overrides on this wrapper.
            return m_writer.ToElement();
        }

        /// <summary>
        /// Gets a skeleton writer for a sub context wrapping the underlying writer instance.
        /// Examples for context include an element key.
        /// </summary>
        /// <param name="key">The context in which to place the writer.</param>
        /// <returns>A new writer. </returns>
        public override IWriter GetWriter(string key)
        {
            // The sub-context writer comes from the underlying writer, not a new ReWriter around
            // it. Nested sections written with it leave this wrapper behind. A derived class that
            // must apply its behaviour at every depth has to override this and wrap the result.
            return m_writer.GetWriter(key);
        }

        /// <summary>
        /// Write a serializable object against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void Write<T>(string key, T value)
        {
            // Key and value pass through as given. Any check on key (null, empty or duplicate) is
            // left to the underlying writer.
            m_writer.Write<T>(key, value);
        }

        /// <summary>
        /// Write an enumeration of serializable objects against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteArray<T>(string key, IEnumerable<T> array)
        {
            // The enumeration is handed over as is, without being enumerated here. A lazy sequence
            // is therefore enumerated only as often as the underlying writer enumerates it.
            m_writer.WriteArray<T>(key, array);
        }

        /// <summary>
        /// Write a boolean against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteBoolean(string key, bool value)
        {
            // Passes the key and value to the underlying writer unchanged.
            m_writer.WriteBoolean(key, value);
        }

        /// <summary>
        /// Write an enumeration of booleans against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteBooleanArray(string key, IEnumerable<bool> array)
        {
            // The sequence is handed over as is; a null or empty sequence is handled however the
            // underlying writer handles it.
            m_writer.WriteBooleanArray(key, array);
        }

        /// <summary>
        /// Write an 8 bit unsigned integer against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteByte(string key, byte value)
        {
            // Passes the key and value to the underlying writer unchanged.
            m_writer.WriteByte(key, value);
        }

        /// <summary>
        /// Write an enumeration of 8 bit unsigned integers against a given key using the underlying writer
        /// instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteByteArray(string key, IEnumerable<byte> array)
        {
            // The sequence is handed over without buffering.
            m_writer.WriteByteArray(key, array);
        }

        /// <summary>
        /// Write a DateTime against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteDateTime(string key, DateTime value)
        {
            // The DateTime is passed as is, including its Kind; any conversion between local and
            // UTC time is left to the underlying writer.
            m_writer.WriteDateTime(key, value);
        }

        /// <summary>
        /// Write an enumeration of DateTimes against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteDateTimeArray(string key, IEnumerable<DateTime> array)
        {
            // The sequence is handed over without buffering.
            m_writer.WriteDateTimeArray(key, array);
        }

        /// <summary>
        /// Write a decimal number against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteDecimal(string key, decimal value)
        {
            // Passes the key and value to the underlying writer unchanged.
            m_writer.WriteDecimal(key, value);
        }

        /// <summary>
        /// Write an enumeration of decimals against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteDecimalArray(string key, IEnumerable<decimal> array)
        {
            // The sequence is handed over without buffering.
            m_writer.WriteDecimalArray(key, array);
        }

        /// <summary>
        /// Write a 64 bit floating point number against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteDouble(string key, double value)
        {
            // Special values such as NaN and infinities reach the underlying writer unchanged.
            m_writer.WriteDouble(key, value);
        }

        /// <summary>
        /// Write an enumeration of 64 bit floating point numbers against a given key using the underlying writer
        /// instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteDoubleArray(string key, IEnumerable<double> array)
        {
            // The sequence is handed over without buffering.
            m_writer.WriteDoubleArray(key, array);
        }

        /// <summary>
        /// Write an enum against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteEnum<T>(string key, T value)
        {
            // The generic argument is inferred from value, so T keeps the struct and Enum
            // constraints of the caller's call.
            m_writer.WriteEnum(key, value);
        }

        /// <summary>
        /// Writes an enumeration of enums against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteEnumArray<T>(string key, IEnumerable<T> array)
        {
            // T is inferred from the array, so the enum type stays the caller's.
            m_writer.WriteEnumArray(key, array);
        }

        /// <summary>
        /// Write a 32 bit floating point number against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteFloat(string key, float value)
        {
            // Special float values such as NaN pass through unchanged.
            m_writer.WriteFloat(key, value);
        }

        /// <summary>
        /// Write an enumeration of 32 bit floating point numbers against a given key using the underlying writer
        /// instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteFloatArray(string key, IEnumerable<float> array)
        {
            // The sequence is handed over without buffering.
            m_writer.WriteFloatArray(key, array);
        }

        /// <summary>
        /// Write a Guid against the given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteGuid(string key, Guid value)
        {
            // Passes the key and value to the underlying writer unchanged.
            m_writer.WriteGuid(key, value);
        }

        /// <summary>
        /// Write an enumeration of Guids against the given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteGuidArray(string key, IEnumerable<Guid> array)
        {
            // The sequence is handed over without buffering.
            m_writer.WriteGuidArray(key, array);
        }

        /// <summary>
        /// Write a 32 bit signed integer against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteInt32(string key, int value)
        {
            // Passes the key and value to the underlying writer unchanged.
            m_writer.WriteInt32(key, value);
        }

        /// <summary>
        /// Write an enumeration of 32 bit signed integers against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteInt32Array(string key, IEnumerable<int> array)
        {
            // The sequence is handed over without buffering.
            m_writer.WriteInt32Array(key, array);
        }

        /// <summary>
        /// Write a 64 bit signed integer against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteInt64(string key, long value)
        {
            // Passes the key and value to the underlying writer unchanged.
            m_writer.WriteInt64(key, value);
        }

        /// <summary>
        /// Write an enumeration of 64 bit signed integers against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteInt64Array(string key, IEnumerable<long> array)
        {
            // The sequence is handed over without buffering.
            m_writer.WriteInt64Array(key, array);
        }

        /// <summary>
        /// Write a string against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteString(string key, string value)
        {
            // A null string reaches the underlying writer unchanged; how it is stored is decided
            // there.
            m_writer.WriteString(key, value);
        }

        /// <summary>
        /// Write an enumeration of strings against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteStringArray(string key, IEnumerable<string> array)
        {
            // The sequence is handed over without buffering; null items are not filtered out here.
            m_writer.WriteStringArray(key, array);
        }

        /// <summary>
        /// Writes a 32 bit unsigned integer against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteUInt32(string key, uint value)
        {
            // Passes the key and value to the underlying writer unchanged.
            m_writer.WriteUInt32(key, value);
        }

        /// <summary>
        /// Write an enumeration of 32 bit unsigned integers against a given key using the underlying writer
        /// instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteUInt32Array(string key, IEnumerable<uint> array)
        {
            // The sequence is handed over without buffering.
            m_writer.WriteUInt32Array(key, array);
        }

        /// <summary>
        /// Write a 64 bit unsigned integer against a given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteUInt64(string key, ulong value)
        {
            // Passes the key and value to the underlying writer unchanged.
            m_writer.WriteUInt64(key, value);
        }

        /// <summary>
        /// Write an enumeration of 64 bit unsigned integers against a given key using the underlying writer
        /// instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteUInt64Array(string key, IEnumerable<ulong> array)
        {
            // The sequence is handed over without buffering.
            m_writer.WriteUInt64Array(key, array);
        }

        /// <summary>
        /// Write a Uri against the given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteUri(string key, Uri value)
        {
            // The Uri reference is passed as is; a null Uri is not checked here.
            m_writer.WriteUri(key, value);
        }

        /// <summary>
        /// Write an enumeration of Uris against the given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteUriArray(string key, IEnumerable<Uri> array)
        {
            // The sequence is handed over without buffering.
            m_writer.WriteUriArray(key, array);
        }

        /// <summary>
        /// Write a version against the given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value to write.</param>
        public override void WriteVersion(string key, Version value)
        {
            // The Version reference is passed as is; a null version is not checked here.
            m_writer.WriteVersion(key, value);
        }

        /// <summary>
        /// Write an enumeration of versions against the given key using the underlying writer instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="array">The value to write.</param>
        public override void WriteVersionArray(string key, IEnumerable<Version> array)
        {
            // The sequence is handed over without buffering.
            m_writer.WriteVersionArray(key, array);
        }

        /// <summary>
        /// Writes an element.
        /// </summary>
        /// <param name="key">The key the element is stored with.</param>
        /// <param name="element">The element to serialize.</param>
        public override void WriteElement(string key, Element element)
        {
            // The element is serialized entirely by the underlying writer, so this wrapper does
            // not see the writes it makes for the element's contents.
            m_writer.WriteElement(key, element);
        }
    }
}
