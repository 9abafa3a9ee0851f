/*
 * Wraps a single argument value so it can be converted by an IParamValueConverter or marshalled by
 * a Code instance. Missing.Value marks that no value is set, and both Convert and Marsh leave such
 * a value untouched. Conversions and marshals report failure as ParamConvertException, which names
 * the parameter when a name is passed. The Try variants turn any exception into a false result.
 * CanReset guards every ResetValue call, and CanMarsh lets a single value opt out of marshalling.
 * Equality and hashing depend on Value alone; the converter is not compared.
 */
using System;
using System.Collections;
using System.Linq;
using System.Reflection;

namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// The <see cref="ParamValue"/> class
    /// can be used as an opaque value holder,
    /// such as an argument, that can be converted
    /// by a converter or marshalled by code.
    /// </summary>
    public class ParamValue : IEquatable<ParamValue>
    {
        /// <summary>
        /// Example: a collection of three items gives "3 Item(s)". Any other non-null value uses
        /// its ToString.
        /// </summary>
        public static string GetValueRepr(object v)
        {
            if (v == null) { return "null"; }

            var list = v as ICollection;
            if (list != null) { return string.Format("{0} Item(s)", list.Count); }

            return v.ToString();
        }

        public IParamValueConverter Converter { get; set; }
        public bool ConverterCanMarsh
        {
            // True when the converter also implements IParamValueMarshaller.
            get { return Converter is IParamValueMarshaller; }
        }

        /// <summary>
        /// Starts as Missing.Value. The setter is private, so only the constructors, ResetValue,
        /// Convert and Marsh change it.
        /// </summary>
        public object Value { get; private set; } = Missing.Value;
        public bool CanMarsh { get; } = true;
        public bool CanReset { get; } = true;

        #region Construction
        /// <summary>
        /// Initializes a new <see cref="ParamValue"/> with
        /// a missing value.
        /// </summary>
        public ParamValue(bool canMarsh = true, bool canReset = true)
        {
            // CanReset still holds its initializer value true at this point, so this reset always
            // stores Missing.Value, even when canReset is false.
            this.ResetValue();

            CanMarsh = canMarsh;
            CanReset = canReset;
        }
        /// <summary>
        /// Initializes a new instance of <see cref="ParamValue"/> with
        /// the specified <c>value</c>.
        /// </summary>
        public ParamValue(object value, bool canMarsh = true, bool canReset = true)
        {
            // CanReset is still true here from its initializer, so the given value is always
            // stored, whatever canReset says.
            this.ResetValue(value);

            CanMarsh = canMarsh;
            CanReset = canReset;
        }
        /// <summary>
        /// Initializes a new instance of <see cref="ParamValue"/> and
        /// copies the value and converter of the given <see
        /// cref="ParamValue"/> instance.
        /// </summary>
        public ParamValue(ParamValue paramValue, bool canMarsh = true, bool canReset = true)
            : this(paramValue.Value, canMarsh, canReset)
        {
            // Only the converter reference is copied. CanMarsh and CanReset come from the
            // arguments, not from paramValue.
            this.Converter = paramValue.Converter;
        }
        /// <summary>
        /// Initializes a new instance of <see cref="ParamValue"/> with
        /// the specified <c>value</c> and copies the converter of the given
        /// <see cref="ParamValue"/> instance.
        /// </summary>
        public ParamValue(ParamValue paramValue, object value, bool canMarsh = true, bool canReset = true)
            : this(value, canMarsh, canReset)
        {
            this.Converter = paramValue.Converter;
        }
        #endregion

        /// <summary>
        /// Any exception from Convert, not only ParamConvertException, becomes a false result.
        /// </summary>
        public bool TryConvert(ConvertDirection direction, bool resetOnError)
        {
            try
            {
                Convert(direction, resetOnError);
                return true;
            }
            catch
            {}
            return false;
        }
        public bool TryConvert(string paramName, ConvertDirection direction, bool resetOnError)
        {
            try
            {
                Convert(paramName, direction, resetOnError);
                return true;
            }
            catch
            {}
            return false;
        }
        public void Convert(string paramName, ConvertDirection direction, bool resetOnError)
        {
            ConvertValue(direction, resetOnError, paramName);
        }
        public void Convert(ConvertDirection direction, bool resetOnError)
        {
            ConvertValue(direction, resetOnError);
        }
        /// <summary>
        /// Returns without change when there is no converter or no value, and a true Cast replaces
        /// Value with the result. A false Cast throws ParamConvertException; with resetOnError set,
        /// it first assigns Missing.Value directly, bypassing CanReset. When Cast itself throws,
        /// Value keeps its old content and resetOnError is not applied.
        /// </summary>
        private void ConvertValue(ConvertDirection direction, bool resetOnError, string name = null)
        {
            if (Converter == null) { return; }
            if (this.Value == Missing.Value) { return; }

            ParamConvertException ex;

            try
            {
                object result;
                if (Converter.Cast(direction, Value, out result))
                {
                    Value = result; return;
                }
            }
            catch (ParamConvertException mex)
            {
                // A named call rebuilds the exception with the parameter name and keeps the
                // original type names.
                if (string.IsNullOrEmpty(name))
                    throw;
                else throw new ParamConvertException(name, mex.FromTypeName, mex.ToTypeName);
            }
            catch (Exception)
            {
                // Any other exception is replaced by a ParamConvertException built from this
                // value.
                if (string.IsNullOrEmpty(name))
                    throw new ParamConvertException(this);
                else throw new ParamConvertException(name, this);
            }

            if (string.IsNullOrEmpty(name))
                ex = new ParamConvertException(this);
            else ex = new ParamConvertException(name, this);

            if (resetOnError)
                Value = Missing.Value;

            throw ex;
        }
        public bool TryMarsh(Code code, ConvertDirection direction, bool resetOnError)
        {
            try
            {
                Marsh(code, direction, resetOnError);
                return true;
            }
            catch
            {}
            return false;
        }
        public bool TryMarsh(Code code, string paramName, ConvertDirection direction, bool resetOnError)
        {
            try
            {
                Marsh(code, paramName, direction, resetOnError);
                return true;
            }
            catch
            {}
            return false;
        }
        public void Marsh(Code code, string paramName, ConvertDirection direction, bool resetOnError)
        {
            MarshValue(code, direction, resetOnError, paramName);
        }
        public void Marsh(Code code, ConvertDirection direction, bool resetOnError)
        {
            MarshValue(code, direction, resetOnError);
        }
        /// <summary>
        /// A null code fails before the missing-value test. Marshalling happens only when both this
        /// value and the code allow it; otherwise Value stays as it is and no error is raised.
        /// </summary>
        private void MarshValue(Code code, ConvertDirection direction, bool resetOnError, string name = null)
        {
            if (code == null)
                throw new ParamConverterException("code can not be null when marshalling values");

            if (Value == Missing.Value) { return; }

            try
            {
                if (CanMarsh && code.CanMarsh)
                {
                    Value = code.Marsh(direction, Value);
                }
            }
            catch (ParamConvertException mex)
            {
                // On failure, Value is cleared directly when resetOnError is set, ignoring
                // CanReset, before the exception is rethrown or rewrapped.
                if (resetOnError)
                    Value = Missing.Value;

                if (string.IsNullOrEmpty(name))
                    throw;
                else throw new ParamConvertException(name, mex.FromTypeName, mex.ToTypeName);
            }
            catch (Exception)
            {
                if (resetOnError)
                    Value = Missing.Value;

                if (string.IsNullOrEmpty(name))
                    throw new ParamConvertException(this);
                else throw new ParamConvertException(name, this);
            }
        }
        /// <summary>
        /// When CanReset is false, the call does nothing and gives no sign of it.
        /// </summary>
        public void ResetValue(object value)
        {
            if (CanReset)
            {
                Value = value;
            }
        }
        public void ResetValue()
        {
            if (CanReset)
            {
                Value = Missing.Value;
            }
        }

        #region Object Equality

        public static bool operator != (ParamValue left, ParamValue right)
        {
            return !(left == right);
        }

        public static bool operator == (ParamValue left, ParamValue right)
        {
            if (left is null) return (right is null);

            return left.Equals(right);
        }

        /// <summary>
        /// Compares values with the current value's Equals. A null Value equals only another null
        /// Value, and two missing values are equal because Missing.Value is a single instance.
        /// </summary>
        public virtual bool Equals(ParamValue other)
        {
            if (other is null) { return false; }

            if (this.Value == null)
                return other.Value == null;

            return this.Value.Equals(other.Value);
        }

        public override bool Equals(object obj)
        {
            if (obj is null) return false;
            // obj is typed as object here, so == compares references and catches the same
            // instance.
            if (this is object && this == obj) return true;

            return this.Equals(obj as ParamValue);
        }

        public override int GetHashCode()
        {
            // Hashes only Value, matching Equals; a null Value gives 0.
            return Value == null ? 0 : Value.GetHashCode();
        }

        #endregion
    }
}
