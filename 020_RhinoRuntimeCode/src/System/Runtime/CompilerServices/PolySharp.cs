#pragma warning disable
using Microsoft.CodeAnalysis;
using System;
using System.CodeDom.Compiler;
using System.Runtime.CompilerServices;
using System.Runtime.Versioning;

namespace System.Runtime.CompilerServices
{
	/// <summary>Indicates the state of nullability within a nullable type, and at the outermost layer.</summary>
	[AttributeUsage(AttributeTargets.Class | AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Event | AttributeTargets.Parameter | AttributeTargets.ReturnValue | AttributeTargets.GenericParameter, AllowMultiple = false, Inherited = false)]
	internal sealed class NullableAttribute : Attribute
	{
		/// <summary>Gets the array of flag values contained in the attribute.</summary>
		public byte[] NullableFlags { get; }

		/// <summary>Initializes the <see cref="NullableAttribute" />.</summary>
		/// <param name="a">
		/// The flag's value:
		/// 1: NotNull.
		/// 2: MaybeNull.
		/// </param>
		public NullableAttribute(byte a)
		{
			// A single flag applies to the whole type.
			NullableFlags = new byte[] { a };
		}

		/// <summary>Initializes the <see cref="NullableAttribute" />.</summary>
		/// <param name="a">
		/// The array of flag values.
		/// 1: NotNull.
		/// 2: MaybeNull.
		/// </param>
		public NullableAttribute(byte[] a)
		{
			// Flags in order for the type and its generic arguments.
			NullableFlags = a;
		}
	}

	/// <summary>Indicates the state of nullability within a nullable type's generic arguments, definition and all its base definitions.</summary>
	[AttributeUsage(AttributeTargets.Class | AttributeTargets.Struct | AttributeTargets.Method | AttributeTargets.Interface | AttributeTargets.Delegate, AllowMultiple = false, Inherited = false)]
	internal sealed class NullableContextAttribute : Attribute
	{
		public readonly byte Flag;

		public NullableContextAttribute(byte a)
		{
			Flag = a;
		}
	}
}
