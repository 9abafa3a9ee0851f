using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Represent a <see cref="string"/> input item plus an optional path.
/// </summary>
public class CompileSource
{
	/// <summary>
	/// Gets the path of the source file. The default value is an empty string.
	/// </summary>
	public string Path { get; } = string.Empty;

	/// <summary>
	/// Gets the source text.
	/// </summary>
	public string Text { get; }

	/// <summary>
	/// A null text throws here, so the constructors chaining to this one reject it too.
	/// </summary>
	public CompileSource(string text)
	{
		this.Text = text ?? throw new ArgumentNullException(nameof(text));
	}

	public CompileSource(string text, string path)
		: this(text)
	{
		Path = path ?? throw new ArgumentNullException(nameof(path));
	}

	public CompileSource(string text, Uri uri)
		: this(text, uri.ToString())
	{
	}
	
	// Load source data into Text buffer.  We should never need to
	// pass a custom encoding as location should be reserved for
	// binary references like WASM or dotnet assemblies.
	public CompileSource(Uri uri)
	{
		var storageItem = uri.GetStorage().Load();
		this.Text = StorageCharData.GetCharacters(storageItem.Data);
		this.Path = uri.ToNormPath();
	}

	/// <summary>
	/// Inline text wins over the Uri; with neither, Text is left null.
	/// </summary>
	public CompileSource(ICode code)
	{
		// Preload or URI assignment..
		if (code.HasText())
			this.Text = code.Text;
		else if (code.HasUri())
		{
			var storageItem = code.Uri.GetStorage().Load();
			this.Text = StorageCharData.GetCharacters(storageItem.Data);
		}
		// When code has no Uri, Path becomes null rather than the empty default.
		this.Path = code.Uri?.ToNormPath();
	}
}
