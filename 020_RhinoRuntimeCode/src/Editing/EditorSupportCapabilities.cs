namespace Rhino.Runtime.Code.Editing
{
	/// <summary>
	/// Built by chaining With calls. Each call mutates and returns this same instance.
	/// </summary>
	public sealed class EditorSupportCapabilities
	{
		/// <summary>
		/// Shared static instance. Calling With methods on it would change it for every user, so
		/// build a new instance instead.
		/// </summary>
		public static EditorSupportCapabilities None { get; } = new EditorSupportCapabilities();

		public bool Diagnostics { get; private set; }
		public bool Formatting { get; private set; }
		public bool Hover { get; private set; }
		public bool Completion { get; private set; }

		/// <summary>
		/// Opt-in that editor implementation could fecilitate diagnostic (linter support). 
		/// </summary>
		/// <returns>Editor implementation specification.</returns>
		public EditorSupportCapabilities WithDiagnostics()
		{
			// Flags only turn on; no method here turns one back off.
			Diagnostics = true;

			return this;
		}

		/// <summary>
		/// Opt-in that editor implementation could fecilitate document formatting. 
		/// </summary>
		/// <returns>Editor implementation specification.</returns>
		public EditorSupportCapabilities WithFormatting()
		{
			Formatting = true;

			return this;
		}

		/// <summary>
		/// Opt-in that editor implementation could fecilitate hovers.
		/// </summary>
		/// <returns>Editor implementation specification.</returns>
		public EditorSupportCapabilities WithHover()
		{
			Hover = true;

			return this;
		}

		/// <summary>
		/// Opt-in that editor implementation could fecilitate code compeletion suggestions.
		/// </summary>
		/// <returns>Editor implementation specification.</returns>
		public EditorSupportCapabilities WithCompletion()
		{
			Completion = true;

			return this;
		}
	}
}
