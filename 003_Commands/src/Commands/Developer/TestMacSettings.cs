/*
 * Hidden command that checks how the settings service behaves on non-Windows hosts. It reads a
 * string key through a reader for the plug-in's section, writes a new value through a separate
 * writer for that section, then reads again with the same reader and prints both results.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;

namespace Commands.Commands.Developer
{
	/// <summary>
	/// TestMacSettings command class.
	/// </summary>
	[CommandStyle(Style.Hidden)]
	public class TestMacSettings : Command
	{
		/// <summary>
		/// Set by the constructor, so it holds the most recently constructed instance.
		/// </summary>
		static public TestMacSettings Instance { get; private set; }
		public TestMacSettings()
		{
			Instance = this;
		}

		public override string EnglishName
		{
			get { return "TestMacSettings"; }
		}

		protected override Result RunCommand(RhinoDoc doc, RunMode mode)
		{
			// Always check for the OS version. This command does not work on Windows!
			if (HostUtils.RunningOnWindows)
				return Result.Nothing;

			string key;
			// Joining the plug-in name and id gives the reader and writer the same section name.
			string section = $"{CommandsPlugIn.Instance.Name}.{CommandsPlugIn.Instance.Id}";

			var reader = PersistentSettings.Service.GetReader(section);
			if (reader == null)
				return Result.Failure;

			key = "new.test.key";

			var result = reader.TryGetString(key, out string string_value);

			RhinoApp.WriteLine($"BEFORE Success={result} Key=\"{key}\" Value=\"{string_value}\"");
			
			var writer = PersistentSettings.Service.GetWriter(section);

			if (writer == null)
				return Result.Failure;

			writer.WriteString(key, "some.string.value.booger");

			// The earlier reader is reused rather than fetched again, so the AFTER line shows
			// whether an existing reader sees a later write.
			result = reader.TryGetString(key, out string_value);

			RhinoApp.WriteLine($"AFTER Success={result} Key=\"{key}\" Value=\"{string_value}\"");

			return Result.Success;
		}
	}
}
