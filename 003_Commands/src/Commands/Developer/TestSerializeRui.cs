/*
 * Round-trips RUI files through RuiDeserializer and RuiSerializer and compares each result, as
 * text, with a reference copy in an r9 subfolder. The prompt accepts either a folder, chosen when
 * the path has no extension, or a single file. Files are handled in sorted order, and each
 * serialized result is written to memory. On a mismatch, both texts are copied to the temp folder
 * and opened side by side with "code --diff". The loop then asks whether to repeat the same file
 * or go to the next one. Matching files and files without a reference move on without asking.
 */
using System;
using System.IO;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.UI.Internal.RuiIo;


namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestSerializeRui : Command
  {
    public override string EnglishName => "TestSerializeRui";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var path = string.Empty;

      if (RhinoGet.GetString("rui-folder", false, ref path) != Result.Success)
        return Result.Cancel;

      var files = new string[] { };
      var r9files = new string[] { };
      if (string.IsNullOrEmpty(Path.GetExtension(path)))
      {
        files = Directory.GetFiles(path, "*.rui", SearchOption.TopDirectoryOnly);
        r9files = Directory.GetFiles(Path.Combine(path, "r9"), "*.rui", SearchOption.TopDirectoryOnly);
      }
      else
      {
        files = new string[] { path };
        var folder = Path.GetDirectoryName(path);
        var ruifile = Path.GetFileNameWithoutExtension(path);
        // For a single file, the first r9 file whose path contains the file's base name becomes
        // the only candidate. The exact-name check further down still decides whether it is used.
        r9files = Directory.GetFiles(Path.Combine(folder, "r9"), "*.rui", SearchOption.TopDirectoryOnly).Where(f => f.Contains(ruifile)).Take(1).ToArray();
      }
      
      files = files.OrderBy(f => f).ToArray();
      var fileIndex = -1;
      var next = true;
      var ruiIsSame = false;
      // fileIndex starts at -1, so the first pass moves to 0. It advances after a match, after a
      // missing reference or after a "next" answer. It stays put after "repeat", so that file is
      // read and compared again.
      do
      {
        if (next || ruiIsSame)
          ++fileIndex;

        if (fileIndex >= files.Length)
          break;

        var file = files[fileIndex];
        var newRuiFile = string.Empty;
        RhinoApp.WriteLine(file);

        using (var sr = new StreamReader(file))
        {
          RuiDeserializer.TryGetFromStream(RuiFileSource.FromRuiElements, Guid.Empty, sr.BaseStream, file, typeof(TestDeserializeRui).Assembly, out var ruiFile);
          var serializer = new RuiSerializer(ruiFile);
          var mem = new MemoryStream();
          var sw = new StreamWriter(mem);
          serializer.Write(sw.BaseStream);
          // The memory stream is rewound first; without that, ReadToEnd would start at the end and
          // return an empty string.
          mem.Seek(0, SeekOrigin.Begin);
          newRuiFile = new StreamReader(mem).ReadToEnd();
        }


        var original_file_dir = Path.Combine(Path.GetDirectoryName(file), "r9");
        var original_file_name = Path.GetFileNameWithoutExtension(file) + "_r9.rui";
        // The reference for "x.rui" must be "r9\x_r9.rui"; if it is absent, the file is
        // skipped.
        var r9file = r9files.FirstOrDefault(f => f.Equals(Path.Combine(original_file_dir, original_file_name)));
        if (r9file == null)
        {
          RhinoApp.WriteLine("No reference file found for {0}", file);
          ruiIsSame = true;
          continue;
        }
        var origRuiFile = File.ReadAllText(r9file);

        // The file counts as matching unless the texts differ, and a match makes the loop advance
        // without prompting.
        ruiIsSame = true;

        if (!origRuiFile.Equals(newRuiFile))
        {
          ruiIsSame = false;
          var tempFolder = Path.GetTempPath();

          var newRuiFilePath = Path.Combine(tempFolder, Path.GetFileName(file));
          File.Delete(newRuiFilePath);
          File.WriteAllText(newRuiFilePath, newRuiFile);

          var origRuiFilePath = Path.Combine(tempFolder, Path.GetFileName(r9file));
          File.Delete(origRuiFilePath);
          File.WriteAllText(origRuiFilePath, origRuiFile);

          var psi = new System.Diagnostics.ProcessStartInfo();
          psi.FileName = @"code";
          psi.Arguments = @"--diff ""{0}"" ""{1}"" --new-window".Replace("{0}", origRuiFilePath).Replace("{1}", newRuiFilePath);
          psi.UseShellExecute = false;
          psi.RedirectStandardOutput = false;
          psi.RedirectStandardError = false;
          psi.CreateNoWindow = true;

          new System.Diagnostics.Process() { StartInfo = psi }.Start();
        }

      } while (ruiIsSame || RhinoGet.GetBool("repeat?", true, "repeat", "next", ref next) == Result.Success);
      return Result.Success;
    }
  }
}
