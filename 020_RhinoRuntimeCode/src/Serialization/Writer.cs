using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Serialization
{
    /// <summary>
    /// Defines the methods and properties required to write serialized objects.
    /// </summary>
    public abstract class Writer : IWriter
    {
        /// <summary>
        /// Returns a primitive writer for a given primitive type.
        /// </summary>
        /// <typeparam name="T">
        /// The primitive type. Implementations should bear in mind that certain types are not primitives
        /// and will not be able to returned suitable writers.
        /// </typeparam>
        /// <returns>A primitive writer for primitive type T.</returns>
        public abstract IPrimWriter<T> ToPrimitive<T>();

        /// <summary>
        /// Returns a writer capable of writing enumerations of primitive types.
        /// </summary>
        /// <typeparam name="T">
        /// The primitive type. Implementations should bear in mind that certain types are not primitives
        /// and will not be able to returned suitable writers.
        /// </typeparam>
        /// <returns>An array writer capable of writing arrays of primitives.</returns>
        public abstract IPrimArrayWriter<T> ToPrimitiveArray<T>();

        /// <summary>
        /// Returns a writer capable of writing serializable objects.
        /// </summary>
        /// <typeparam name="T">
        /// The type of the serializable object. Implementations should bear in mind that certain types do conform to this constraint
        /// but are not serializable and will not be able to returned suitable writers.
        /// </typeparam>
        /// <returns>A single writer capable of writing serializable objects.</returns>
        public abstract ISingleWriter<T> ToSingle<T>() where T : ISerializable;

        /// <summary>
        /// Returns a writer capable of writing enumerations of serializable objects.
        /// </summary>
        /// <typeparam name="T">See parameter T of <see cref="ToSingle{T}"/>.</typeparam>
        /// <returns>An array writer capable of writing enumerations of serializable objects.</returns>
        public abstract IArrayWriter<T> ToArray<T>() where T : ISerializable;

        /// <summary>
        /// Returns a writer capable of writing a heterogeneous collection of arbitrarily typed elements. 
        /// </summary>
        /// <returns>An element writer.</returns>
        public abstract IElementWriter ToElement();

        /// <summary>
        /// Gets a skeleton writer for a sub context.
        /// Examples for context include an element key.
        /// </summary>
        /// <param name="key">The context in which to place the writer.</param>
        /// <returns>A new writer. </returns>
        public abstract IWriter GetWriter(string key);

        /// <summary>
        /// Write a serializable object against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the object.</param>
        /// <param name="value">The serializable object to write.</param>
        public abstract void Write<T>(string key, T value) where T : ISerializable;

        /// <summary>
        /// Write an enumeration of serializable objects against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the object.</param>
        /// <param name="array">The enumeration.</param>
        public abstract void WriteArray<T>(string key, IEnumerable<T> array) where T : ISerializable;

        /// <summary>
        /// Write a boolean against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the boolean.</param>
        /// <param name="value">The boolean value.</param>
        public abstract void WriteBoolean(string key, bool value);

        /// <summary>
        /// Write an enumeration of booleans against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the array.</param>
        /// <param name="array">The array of booleans.</param>
        public abstract void WriteBooleanArray(string key, IEnumerable<bool> array);

        /// <summary>
        /// Write an 8 bit unsigned integer against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the 8 bit unsigned integer.</param>
        /// <param name="value">The value of the 8 bit unsigned integer.</param>
        public abstract void WriteByte(string key, byte value);

        /// <summary>
        /// Write an enumeration of 8 bit unsigned integers against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the array.</param>
        /// <param name="array">The enumeration of 8 bit unsigned integers.</param>
        public abstract void WriteByteArray(string key, IEnumerable<byte> array);

        /// <summary>
        /// Write a DateTime against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the DateTime.</param>
        /// <param name="value">The DateTime.</param>
        public abstract void WriteDateTime(string key, DateTime value);

        /// <summary>
        /// Write an enumeration of DateTimes against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the array.</param>
        /// <param name="array">The enumeration of DateTimes.</param>
        public abstract void WriteDateTimeArray(string key, IEnumerable<DateTime> array);

        /// <summary>
        /// Write a decimal number against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the decimal number.</param>
        /// <param name="value">The decimal number.</param>
        public abstract void WriteDecimal(string key, decimal value);

        /// <summary>
        /// Write an enumeration of decimals against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the array.</param>
        /// <param name="array">The enumeration of decimals.</param>
        public abstract void WriteDecimalArray(string key, IEnumerable<decimal> array);

        /// <summary>
        /// Write a 64 bit floating point number against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the 64 bit floating point number.</param>
        /// <param name="value">The 64 bit floating point number.</param>
        public abstract void WriteDouble(string key, double value);

        /// <summary>
        /// Write an enumeration of 64 bit floating point numbers against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the array.</param>
        /// <param name="array">The enumeration of 64 bit floating point numbers.</param>
        public abstract void WriteDoubleArray(string key, IEnumerable<double> array);

        /// <summary>
        /// Write an enum against a given key.
        /// </summary>
        /// <typeparam name="T">The type of enum.</typeparam>
        /// <param name="key">The key with which to identify the enum.</param>
        /// <param name="value">The value of the enum.</param>
        public abstract void WriteEnum<T>(string key, T value) where T: struct, Enum;

        /// <summary>
        /// Writes an enumeration of enums against a given key.
        /// </summary>
        /// <typeparam name="T">The type of the enums.</typeparam>
        /// <param name="key">The key with which to identify the array.</param>
        /// <param name="array">The enumeration of enums.</param>
        public abstract void WriteEnumArray<T>(string key, IEnumerable<T> array) where T: struct, Enum;

        /// <summary>
        /// Write a 32 bit floating point number against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the floating point number.</param>
        /// <param name="value">The 32 bit floating point number.</param>
        public abstract void WriteFloat(string key, float value);

        /// <summary>
        /// Write an enumeration of 32 bit floating point numbers against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the enumeration.</param>
        /// <param name="array">The enumeration of 32 bit floating point numbers.</param>
        public abstract void WriteFloatArray(string key, IEnumerable<float> array);

        /// <summary>
        /// Write a guid against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the guid.</param>
        /// <param name="value">The guid.</param>
        public abstract void WriteGuid(string key, Guid value);

        /// <summary>
        /// Write an enumeration of guids against the given key.
        /// </summary>
        /// <param name="key">The key with which to identify the enumeration.</param>
        /// <param name="array">The enumeration of guids.</param>
        public abstract void WriteGuidArray(string key, IEnumerable<Guid> array);

        /// <summary>
        /// Write a 32 bit signed integer against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the 32 bit signed integer.</param>
        /// <param name="value">The 32 bit signed integer.</param>
        public abstract void WriteInt32(string key, int value);

        /// <summary>
        /// Write an enumeration of 32 bit signed integers against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the array.</param>
        /// <param name="array">The enumeration of 32 bit signed integers.</param>
        public abstract void WriteInt32Array(string key, IEnumerable<int> array);

        /// <summary>
        /// Write a 64 bit signed integer against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the 64 bit signed integer.</param>
        /// <param name="value">The 64 bit signed integer.</param>
        public abstract void WriteInt64(string key, long value);

        /// <summary>
        /// Write an enumeration of 64 bit signed integers against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the array.</param>
        /// <param name="array">The enumeration of 64 bit signed integers.</param>
        public abstract void WriteInt64Array(string key, IEnumerable<long> array);

        /// <summary>
        /// Write a string against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the string.</param>
        /// <param name="value">The string.</param>
        public abstract void WriteString(string key, string value);

        /// <summary>
        /// Write an enumeration of strings against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the array.</param>
        /// <param name="array">The enumeration of strings.</param>
        public abstract void WriteStringArray(string key, IEnumerable<string> array);

        /// <summary>
        /// Writes a 32 bit unsigned integer against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the 32 bit unsigned integer</param>
        /// <param name="value">The 32 bit unsigned integer.</param>
        public abstract void WriteUInt32(string key, uint value);

        /// <summary>
        /// Write an enumeration of 32 bit unsigned integers against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the array.</param>
        /// <param name="array">The enumeration of 32 bit unsigned integers.</param>
        public abstract void WriteUInt32Array(string key, IEnumerable<uint> array);

        /// <summary>
        /// Write a 64 bit unsigned integer against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the 64 bit unsigned integer.</param>
        /// <param name="value">The 64 bit unsigned integer.</param>
        public abstract void WriteUInt64(string key, ulong value);

        /// <summary>
        /// Write an enumeration of 64 bit unsigned integers against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the array.</param>
        /// <param name="array">The enumeration of 64 bit unsigned integers.</param>
        public abstract void WriteUInt64Array(string key, IEnumerable<ulong> array);

        /// <summary>
        /// Write a Uri against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the Uri.</param>
        /// <param name="value">The Uri.</param>
        public abstract void WriteUri(string key, Uri value);

        /// <summary>
        /// Write an enumeration of Uris against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the array.</param>
        /// <param name="array">The enumeration of Uris.</param>
        public abstract void WriteUriArray(string key, IEnumerable<Uri> array);

        /// <summary>
        /// Write a semantic version against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the version.</param>
        /// <param name="value">The version.</param>
        public abstract void WriteVersion(string key, Version value);

        /// <summary>
        /// Write an enumeration of versions against a given key.
        /// </summary>
        /// <param name="key">The key with which to identify the arrays.</param>
        /// <param name="array">The enumeration of versions.</param>
        public abstract void WriteVersionArray(string key, IEnumerable<Version> array);

        /// <summary>
        /// Writes an element.
        /// </summary>
        /// <param name="key">The key the element is stored with.</param>
        /// <param name="element">The element to serialize.</param>
        public abstract void WriteElement(string key, Element element);

        #region IDispose

        /// <summary>
        /// Dispose pattern.
        /// </summary>
        public void Dispose()
        {
            // Dispose itself is not virtual; derived classes put their cleanup in Dispose(bool).
            // Passing true tells them managed resources may still be touched.
            Dispose(true);
            // This runs after Dispose(true), so if cleanup throws, a finalizer a derived class may
            // declare stays registered. Writer itself declares no finalizer, so this call only
            // matters for derived types that add one.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Allows derived classes to define any custom Dispose code.
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing) { }

        #endregion
    }
}
