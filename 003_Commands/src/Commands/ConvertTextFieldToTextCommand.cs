/*
 * Replaces text-field expressions in annotations with their evaluated values. It works either on
 * picked annotations or, through the All option, on every non-reference, non-deleted annotation
 * plus those inside embedded block definitions. ConvertFields handles each annotation: it finds
 * the fields, evaluates them against the owning object, and returns an edited duplicate, or null
 * when nothing changed. Callers swap in the duplicate and add up converted and skipped counts for
 * ReportResults.
 */
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner)]
  public class ConvertTextFieldToTextCommand : Command
  {
    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("ConvertTextFieldToText"); }
    }

    // Special token that is stripped from the text before fields are parsed.
    private readonly string m_multirun_field = "<%multirunfield%>";

    /// <summary>
    /// The lazy .*? stops at the first "&gt;%", so "%&lt;A&gt;% and %&lt;B&gt;%" gives two matches
    /// rather than one spanning both. Singleline lets a field span line breaks.
    /// </summary>
    private readonly static Regex s_field_regex = new Regex("%<.*?>%", RegexOptions.Singleline);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      GetObject go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select annotations to convert fields to text", 3059));
      go.AddOption(Localization.LocalizeCommandOptionName("All", 3077));
      go.GeometryFilter = ObjectType.Annotation;

      // Requires at least one object with no upper limit. Picking the All option returns Option
      // before any object is collected.
      var get_rc = go.GetMultiple(1, 0);
      if (get_rc == GetResult.Option)
        return RunAllCommandOption(doc);

      if (get_rc != GetResult.Object)
        return Result.Cancel;

      int num_converted = 0;
      int num_skipped = 0;

      foreach (var obj_ref in go.Objects())
      {
        var rhObj = obj_ref.Object();

        if (rhObj == null)
          continue;

        if (rhObj.Geometry is AnnotationBase annotation)
        {
          var annotation2 = ConvertFields(annotation, rhObj, ref num_skipped);

          if (annotation2 != null)
          {
            // Counts only annotations whose replacement in the document succeeded.
            if (doc.Objects.Replace(rhObj.Id, annotation2, true))
              num_converted++;
          }
        }
      }

      doc.Views.Redraw();
      ReportResults(num_converted, num_skipped);

      return Result.Success;
    }

    private Result RunAllCommandOption(RhinoDoc doc)
    {
      int num_converted = 0;
      int num_skipped = 0;

      // Includes hidden and locked annotations but excludes reference and deleted ones.
      ObjectEnumeratorSettings settings = new ObjectEnumeratorSettings();
      settings.ActiveObjects = true;
      settings.ReferenceObjects = false;
      settings.NormalObjects = true;
      settings.HiddenObjects = true;
      settings.LockedObjects = true;
      settings.DeletedObjects = false;
      settings.ObjectTypeFilter = ObjectType.Annotation;

      var rhino_objects = doc.Objects.FindByFilter(settings);
      if (rhino_objects != null)
      {
        foreach (var rhObj in rhino_objects)
        {
          if (rhObj?.Geometry is AnnotationBase annotation)
          {
            var annotation2 = ConvertFields(annotation, rhObj, ref num_skipped);
            if (annotation2 != null)
            {
              if (doc.Objects.Replace(rhObj.Id, annotation2, true))
                num_converted++;
            }
          }
        }
      }

      // Convert annotations in instance definition geometry
      foreach (var instance_definition in doc.InstanceDefinitions)
      {
        // Only embedded definitions are rewritten. Deleted, reference, linked and
        // linked-and-embedded definitions are skipped.
        if (instance_definition == null || instance_definition.IsDeleted || instance_definition.IsReference)
          continue;

        if (instance_definition.UpdateType == InstanceDefinitionUpdateType.Linked || instance_definition.UpdateType == InstanceDefinitionUpdateType.LinkedAndEmbedded)
          continue;

        var objects = instance_definition.GetObjects();
        if (objects == null || objects.Length < 1)
          continue;

        // Every object goes into the lists in its original order, converted or not, because
        // ModifyGeometry replaces the definition's whole content with these lists.
        var geometry_list = new List<GeometryBase>(objects.Length);
        var attributes_list = new List<ObjectAttributes>(objects.Length);
        int num_idef_converted = 0;

        foreach (var rhObj in objects)
        {
          GeometryBase geometry = rhObj.Geometry;
          if (geometry is AnnotationBase annotation)
          {
            var annotation2 = ConvertFields(annotation, rhObj, ref num_skipped);
            if (annotation2 != null)
            {
              geometry = annotation2;
              num_idef_converted++;
            }
          }
          geometry_list.Add(geometry);
          attributes_list.Add(rhObj.Attributes);
        }

        // Adds one per converted annotation inside the definition, and only if ModifyGeometry
        // succeeds.
        if (num_idef_converted > 0)
        {
          if (doc.InstanceDefinitions.ModifyGeometry(instance_definition.Index, geometry_list, attributes_list))
            num_converted += num_idef_converted;
        }
      }

      doc.Views.Redraw();
      ReportResults(num_converted, num_skipped);

      return Result.Success;
    }

    private AnnotationBase ConvertFields(AnnotationBase annotation, RhinoObject rhObj, ref int num_skipped)
    {
      // PlainTextWithFields keeps field expressions unevaluated, so the regex can find them.
      var plain_text = annotation.PlainTextWithFields;

      if (string.IsNullOrEmpty(plain_text))
        return null;

      // Remove the special multirun field.
      plain_text = plain_text.Replace(m_multirun_field, "");

      var matches = s_field_regex.Matches(plain_text);

      if (matches.Count == 0)
        return null;

      // Evaluate the text fields, if possible
      var fields_dictionary = new Dictionary<string, string>();
      var failed_fields = new HashSet<string>();
      foreach (var m in matches)
      {
        string field = m.ToString();
        // A field repeated in the text is evaluated only once; its single dictionary entry
        // replaces every occurrence.
        if (fields_dictionary.ContainsKey(field) || failed_fields.Contains(field))
          continue;

        // Each field is evaluated in the context of the annotation's own object.
        var field_value = RhinoApp.ParseTextField(field, rhObj, null);

        // Values that are empty, contain "####" or still contain "%<" are
        // treated as fields that could not be evaluated.
        if (string.IsNullOrEmpty(field_value) || field_value.Contains("####") || field_value.Contains("%<"))
        {
          failed_fields.Add(field);
          continue;
        }

        fields_dictionary.Add(field, field_value);
      }

      // The skip count is the number of distinct failed fields in this annotation, added even when
      // other fields succeed.
      num_skipped += failed_fields.Count;

      // Returning null when no field evaluated tells the caller to leave the object untouched.
      if (fields_dictionary.Count == 0)
        return null;

      var rtf_text = annotation.RichText;
      var rtf_has_field = !string.IsNullOrEmpty(rtf_text);
      var annotation2 = annotation.Duplicate() as AnnotationBase;

      if (annotation2 == null)
        return null;

      // If we have RTF text, we need to see if it contains all of the
      // fields that we're replacing.  If the text has been edited since
      // the fields were added, we won't be able to replace everything
      foreach (var kv in fields_dictionary)
      {
        // All or nothing: if any evaluated field's escaped form is missing from the RTF, the
        // plain-text path is used instead. Any partial RTF replacements are then discarded.
        if (!rtf_has_field)
          break;

        // Fields are matched in their RTF-escaped form. Values are escaped too; for example, a
        // value "{x}" is written as "\{x\}".
        var escaped_field = EscapeRtf(kv.Key);
        if (rtf_text.Contains(escaped_field))
          rtf_text = rtf_text.Replace(escaped_field, EscapeRtf(kv.Value));
        else
          rtf_has_field = false;
      }

      if (rtf_has_field)
      {
        annotation2.RichText = rtf_text;
      }
      else
      {
        // On the plain-text path, fields that failed evaluation remain as expressions, and the
        // multirun token is already gone.
        foreach (var kv in fields_dictionary)
          plain_text = plain_text.Replace(kv.Key, kv.Value);

        annotation2.PlainText = plain_text;
      }

      return annotation2;
    }

    private static string EscapeRtf(string str)
    {
      var sb = new StringBuilder(str.Length);

      for (int i = 0; i < str.Length; i++)
      {
        var ch = str[i];
        switch (ch)
        {
          case '\\':
          case '{':
          case '}':
            sb.Append('\\').Append(ch);
            break;

          default:
            if (ch == '\r')
            {
              // Consumes the LF of a CRLF pair, so it yields one paragraph break rather than two.
              if (i + 1 < str.Length && str[i + 1] == '\n')
                i++;

              sb.Append("\\par ");
            }
            else if (ch == '\n')
            {
              sb.Append("\\par ");
            }
            else if (ch > 127)
            {
              sb.Append("\\u").Append((short)ch).Append('?');
            }
            else
            {
              sb.Append(ch);
            }
            break;
        }
      }

      return sb.ToString();
    }

    private static void ReportResults(int num_converted, int num_skipped)
    {
      // Chooses the singular or plural message. The skipped line is printed only when at least one
      // field failed.
      if (1 == num_converted)
        RhinoApp.WriteLine(Localization.LocalizeString("1 annotation object converted.", 3073));
      else
        RhinoApp.WriteLine(Localization.LocalizeString("{0} annotation objects converted.", 3074), num_converted);

      if (1 == num_skipped)
        RhinoApp.WriteLine(Localization.LocalizeString("1 text field could not be evaluated.", 3075));
      else if (num_skipped > 1)
        RhinoApp.WriteLine(Localization.LocalizeString("{0} text fields could not be evaluated.", 3076), num_skipped);
    }
  }
}
