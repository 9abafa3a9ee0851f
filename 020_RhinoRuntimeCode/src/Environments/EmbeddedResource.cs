using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;

namespace Rhino.Runtime.Code.Environments
{
	/// <summary>
	/// Describes <see cref="Assembly"/> embedded data attribute
	/// </summary>
	public abstract class EmbeddedResource : Attribute
	{
		/// <summary>
		/// Gets the <see cref="Assembly"/> container
		/// </summary>
		public Assembly Assembly { get; }

		/// <summary>
		/// Gets the resource key of the embedded resource
		/// </summary>
		public string ResourceKey { get; }

		/// <summary>
		/// Create new <see cref="EmbeddedResource"/> instance
		/// </summary>
		/// <param name="assembly">Assembly that contains the embedded resource</param>
		/// <param name="key">Resource key name</param>
		public EmbeddedResource(Assembly assembly, string key)
		{
			ResourceKey = key;
			Assembly = assembly;
		}

		/// <summary>
		/// Extract Assembly embedded resource to temporary directory
		/// </summary>
		/// <returns>Full path to extracted resource</returns>
		public PackageExtractResult Extract()
		{
			// All extractions share the temp directory. Resources with the same extract file name
			// overwrite each other there.
			return ExtractTo(Path.GetTempPath());
		}

		/// <summary>
		/// Extract Assembly embedded resource to <paramref name="extractPath"/>
		/// </summary>
		/// <param name="extractPath"></param>
		/// <returns>Full path to extracted resource</returns>
		public PackageExtractResult ExtractTo(string extractPath)
		{
			return ExtractTo(Assembly, ResourceKey, extractPath, GetExtractFileName());
		}

		/// <summary>
		/// Extract Assembly embedded resource to temporary directory
		/// </summary>
		/// <param name="deleteZipAfterExtract">Flag to delete extracted temporary zip file</param>
		/// <returns>Extracted zipped contents</returns>
		public PackageExtractZipResult ExtractZip(bool deleteZipAfterExtract = false)
		{
			PackageExtractResult extract = Extract();
			if (extract.Success)
			{
				// The archive is unpacked into a folder under the temp directory named after
				// ResourceKey without its extension.
				string extractTo = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(ResourceKey));
				return ExtractZipTo(extract.Value, extractTo, deleteZipAfterExtract);
			}
			return new PackageExtractZipResult(extract);
		}

		/// <summary>
		/// Extract Assembly embedded resource to <paramref name="extractPath"/>
		/// </summary>
		/// <param name="extractPath">Extract to path</param>
		/// <param name="deleteZipAfterExtract">Flag to delete extracted temporary zip file</param>
		/// <returns>Extracted zipped contents</returns>
		public PackageExtractZipResult ExtractZipTo(string extractPath, bool deleteZipAfterExtract = false)
		{
			PackageExtractResult extract = ExtractTo(extractPath);
			if (extract.Success)
			{
				// The archive is unpacked into the same directory that holds the extracted zip
				// file.
				return ExtractZipTo(extract.Value, extractPath, deleteZipAfterExtract);
			}
			return new PackageExtractZipResult(extract);
		}

		/// <summary>
		/// Extract embedded resource
		/// </summary>
		/// <param name="assembly"><see cref="Assembly"/> value</param>
		/// <param name="resourceKey">Embedded resource key</param>
		/// <param name="extractPath">Directory path to extract file</param>
		/// <param name="extractFileName">File name for extracted file</param>
		/// <returns></returns>
		protected static PackageExtractResult ExtractTo(Assembly assembly, string resourceKey, string extractPath, string extractFileName)
		{
			try
			{
				if (!Directory.Exists(extractPath))
				{
					Directory.CreateDirectory(extractPath);
				}

				string tempFileName = Path.Combine(extractPath, extractFileName);
				// Manifest resource names are the assembly's simple name, a dot, then the key.
				string embeddedResourceName = assembly.GetName().Name + "." + resourceKey;

				using (Stream manifestStream = assembly.GetManifestResourceStream(embeddedResourceName))
				{
					// Determine if the resource exists
					if (null == manifestStream)
					{
						// This is thrown inside the try, so the caller receives a failed result
						// rather than an exception.
						throw new ArgumentException($@"""{resourceKey}"" was not found embedded in ""{assembly.FullName}""");
					}

					// FileMode.Create overwrites any existing file of the same name.
					using (FileStream outputFileStream = new FileStream(tempFileName, FileMode.Create))
					{
						manifestStream.CopyTo(outputFileStream);
					}
				}

				return new PackageExtractResult(tempFileName);
			}
			catch (Exception ex)
			{
				// Every failure, including directory creation and I/O errors, is reported through
				// the result instead of being thrown.
				return new PackageExtractResult($@"Error extracting ""{resourceKey}"" from ""{assembly.FullName}""", ex);
			}
		}

		/// <summary>
		/// Extract zip archive
		/// </summary>
		/// <param name="zipFilePath">Full path to archive to extract</param>
		/// <param name="extractPath">Full extract directory path</param>
		/// <param name="deleteZipAfterExtract">Flag to delete zip archive</param>
		/// <returns>Extract contents</returns>
		protected static PackageExtractZipResult ExtractZipTo(string zipFilePath, string extractPath, bool deleteZipAfterExtract)
		{
			PackageExtractZipResult result;
			try
			{
				// Extract from the archive
				using (ZipArchive archive = ZipFile.OpenRead(zipFilePath))
				{
					// ExtractToDirectory throws if a target file already exists. That error ends
					// up in the failed result below.
					archive.ExtractToDirectory(extractPath);
					// Lists only top-level entries of extractPath. These include anything already
					// present, and the zip itself when it sits there and is kept.
					result = new PackageExtractZipResult(Directory.EnumerateFileSystemEntries(extractPath).ToArray());
				}

				// Delete
				if (deleteZipAfterExtract)
				{
					// Runs after the archive is disposed, because the open archive still holds the
					// file. On failure this is skipped and the zip stays on disk.
					File.Delete(zipFilePath);
				}

				return result;
			}
			catch (Exception ex)
			{
				return new PackageExtractZipResult($"Error extracting zip resource from {zipFilePath} to {extractPath}", ex);
			}
		}

		/// <summary>
		/// Get extract file name
		/// </summary>
		/// <returns></returns>
		protected virtual string GetExtractFileName()
		{
			// Override to give the extracted file a different name. By default it matches the
			// resource key.
			return ResourceKey;
		}
	}
}
