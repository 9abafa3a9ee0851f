/*
 * Editor feature settings in which every toggle is nullable, so null means "unset" rather than
 * off. The operators treat two values as layers: | and + overlay the right side's set toggles onto
 * the left, - strips toggles the left shares with the right, and & keeps only toggles both agree
 * on. The nested diagnose and format options are combined with the same operator at each step.
 * Read and Write carry only toggles that are set and nested options that differ from their Empty
 * values, so unset entries stay null through a round trip.
 */
using Rhino.Runtime.Code.Serialization;
using System;

namespace Rhino.Runtime.Code.Editing
{
	public struct EditContextOptions : IEquatable<EditContextOptions>, ISerializable
	{
		/// <summary>
		/// Default struct value, so every toggle starts as null.
		/// </summary>
		public static EditContextOptions Empty { get; } = new EditContextOptions();

		public bool? WhiteSpaces { get; set; }
		public bool? MiniMap { get; set; }
		public bool? Diagnostics { get; set; }
		public bool? Formatting { get; set; }
		public bool? Hover { get; set; }
		public bool? Completion { get; set; }
		public bool? Folding { get; set; }

		public EditContextDiagnoseOptions DiagnoseOptions { get; set; }
		public EditContextFormatOptions FormatOptions { get; set; }

		/// <summary>
		/// Member-by-member copy of another options value.
		/// </summary>
		public EditContextOptions(EditContextOptions options)
		{
			WhiteSpaces = options.WhiteSpaces;
			MiniMap = options.MiniMap;
			Diagnostics = options.Diagnostics;
			Formatting = options.Formatting;
			Hover = options.Hover;
			Completion = options.Completion;
			Folding = options.Folding;

			DiagnoseOptions = options.DiagnoseOptions;
			FormatOptions = options.FormatOptions;
		}

		public static bool operator ==(EditContextOptions l, EditContextOptions r)
		{
			return l.Equals(r);
		}

		public static bool operator !=(EditContextOptions l, EditContextOptions r)
		{
			return !l.Equals(r);
		}

		/// <summary>
		/// Same overlay as the | operator.
		/// </summary>
		public static EditContextOptions operator +(EditContextOptions l, EditContextOptions r)
		{
			return l | r;
		}

		/// <summary>
		/// Clears each toggle the two sides share and otherwise keeps the left's value, e.g. Hover
		/// true minus true gives null, true minus null gives true, and null minus false stays null.
		/// </summary>
		public static EditContextOptions operator -(EditContextOptions l, EditContextOptions r)
		{
			return new EditContextOptions
			{
				MiniMap = r.MiniMap == l.MiniMap ? null : l.MiniMap,
				WhiteSpaces = r.WhiteSpaces == l.WhiteSpaces ? null : l.WhiteSpaces,
				Diagnostics = r.Diagnostics == l.Diagnostics ? null : l.Diagnostics,
				Formatting = r.Formatting == l.Formatting ? null : l.Formatting,
				Hover = r.Hover == l.Hover ? null : l.Hover,
				Completion = r.Completion == l.Completion ? null : l.Completion,
				Folding = r.Folding == l.Folding ? null : l.Folding,

				DiagnoseOptions = l.DiagnoseOptions - r.DiagnoseOptions,
				FormatOptions = l.FormatOptions - r.FormatOptions,
			};
		}

		/// <summary>
		/// Keeps a toggle only where both sides hold the same value: true and true gives true, true
		/// and false gives null, and null and null gives null.
		/// </summary>
		public static EditContextOptions operator &(EditContextOptions l, EditContextOptions r)
		{
			return new EditContextOptions
			{
				MiniMap = r.MiniMap != l.MiniMap ? null : l.MiniMap,
				WhiteSpaces = r.WhiteSpaces != l.WhiteSpaces ? null : l.WhiteSpaces,
				Diagnostics = r.Diagnostics != l.Diagnostics ? null : l.Diagnostics,
				Formatting = r.Formatting != l.Formatting ? null : l.Formatting,
				Hover = r.Hover != l.Hover ? null : l.Hover,
				Completion = r.Completion != l.Completion ? null : l.Completion,
				Folding = r.Folding != l.Folding ? null : l.Folding,

				DiagnoseOptions = l.DiagnoseOptions & r.DiagnoseOptions,
				FormatOptions = l.FormatOptions & r.FormatOptions,
			};
		}

		/// <summary>
		/// The right side wins wherever it is set, so l.Hover true with r.Hover null gives true,
		/// while l.Hover true with r.Hover false gives false.
		/// </summary>
		public static EditContextOptions operator |(EditContextOptions l, EditContextOptions r)
		{
			return new EditContextOptions
			{
				MiniMap = r.MiniMap ?? l.MiniMap,
				WhiteSpaces = r.WhiteSpaces ?? l.WhiteSpaces,
				Diagnostics = r.Diagnostics ?? l.Diagnostics,
				Formatting = r.Formatting ?? l.Formatting,
				Hover = r.Hover ?? l.Hover,
				Completion = r.Completion ?? l.Completion,
				Folding = r.Folding ?? l.Folding,

				DiagnoseOptions = l.DiagnoseOptions | r.DiagnoseOptions,
				FormatOptions = l.FormatOptions | r.FormatOptions,
			};
		}

		/// <summary>
		/// Two values count as equal when every member matches, so this must stay consistent with
		/// GetHashCode.
		/// </summary>
		public bool Equals(EditContextOptions other)
		{
			return WhiteSpaces == other.WhiteSpaces
				&& MiniMap == other.MiniMap
				&& Diagnostics == other.Diagnostics
				&& Formatting == other.Formatting
				&& Hover == other.Hover
				&& Completion == other.Completion
				&& Folding == other.Folding
				&& DiagnoseOptions.Equals(other.DiagnoseOptions)
				&& FormatOptions.Equals(other.FormatOptions);
		}

		public override bool Equals(object obj)
		{
			if (obj is EditContextOptions other)
				return Equals(other);

			return false;
		}

		public override int GetHashCode()
		{
			// The 17-and-23 multiply-add mixes every member in order, with unchecked letting the
			// sum wrap instead of throwing on overflow.
			var hash = 17;

			unchecked
			{
				// An unset toggle adds -1, keeping null apart from the 0 and 1 that false and true
				// contribute.
				hash = hash * 23 + (WhiteSpaces.HasValue ? WhiteSpaces.Value.GetHashCode() : -1);
				hash = hash * 23 + (MiniMap.HasValue ? MiniMap.Value.GetHashCode() : -1);
				hash = hash * 23 + (Diagnostics.HasValue ? Diagnostics.Value.GetHashCode() : -1);
				hash = hash * 23 + (Formatting.HasValue ? Formatting.Value.GetHashCode() : -1);
				hash = hash * 23 + (Hover.HasValue ? Hover.Value.GetHashCode() : -1);
				hash = hash * 23 + (Completion.HasValue ? Completion.Value.GetHashCode() : -1);
				hash = hash * 23 + (Folding.HasValue ? Folding.Value.GetHashCode() : -1);

				hash = hash * 23 + DiagnoseOptions.GetHashCode();
				hash = hash * 23 + FormatOptions.GetHashCode();
			}

			return hash;
		}

		public void Read(IReader reader)
		{
			// A missing key leaves the current value untouched, so reading into an already
			// populated instance merges onto it.
			if (reader.TryReadBoolean("whitespaces", out var whitespaces))
				WhiteSpaces = whitespaces;

			if (reader.TryReadBoolean("minimap", out var minimap))
				MiniMap = minimap;

			if (reader.TryReadBoolean("diagnostics", out var diagnostics))
				Diagnostics = diagnostics;

			if (reader.TryReadBoolean("formatting", out var formatting))
				Formatting = formatting;

			if (reader.TryReadBoolean("hover", out var hover))
				Hover = hover;
			
			if (reader.TryReadBoolean("completion", out var completion))
				Completion = completion;
			
			if (reader.TryReadBoolean("folding", out var folding))
				Folding = folding;

			if (reader.TryRead<EditContextDiagnoseOptions>("diagnoseOptions", out var diagnoseOptions))
				DiagnoseOptions = diagnoseOptions;

			if (reader.TryRead<EditContextFormatOptions>("formatOptions", out var formatOptions))
				FormatOptions = formatOptions;
		}

		public void Write(IWriter writer)
		{
			// Null toggles are skipped instead of written as false, which keeps "unset" distinct
			// when the value is read back.
			if (WhiteSpaces.HasValue)
				writer.WriteBoolean("whitespaces", WhiteSpaces.Value);

			if (MiniMap.HasValue)
				writer.WriteBoolean("minimap", MiniMap.Value);

			if (Diagnostics.HasValue)
				writer.WriteBoolean("diagnostics", Diagnostics.Value);

			if (Formatting.HasValue)
				writer.WriteBoolean("formatting", Formatting.Value);

			if (Hover.HasValue)
				writer.WriteBoolean("hover", Hover.Value);

			if (Completion.HasValue)
				writer.WriteBoolean("completion", Completion.Value);
			
			if (Folding.HasValue)
				writer.WriteBoolean("folding", Folding.Value);

			// Nested options are written only when they differ from their Empty value.
			if (DiagnoseOptions != EditContextDiagnoseOptions.Empty)
				writer.Write("diagnoseOptions", DiagnoseOptions);

			if (FormatOptions != EditContextFormatOptions.Empty)
				writer.Write("formatOptions", FormatOptions);
		}
	}
}
