/*
 * Splits each selected text annotation into separate annotations, one per hard line break, and
 * places each new annotation where its line sat in the source. RunCommand collects text objects.
 * SplitRunsIntoLines groups the runs into lines and TrimTextRuns strips empty runs at each end.
 * Lines with no visible text are then dropped. LineText builds a one-line entity for each kept
 * line, and VisualLineCount and VerticalJustificationShift measure laid-out boxes on world XY to
 * find each line's offset. Text left with fewer than two lines is counted as unexploded and left
 * as it is, and a summary is printed at the end.
 */
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
  public class ExplodeTextCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("ExplodeText");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new GetObject();
      // The filter compares the runtime class name, so only geometry whose type is named exactly
      // TextEntity can be picked.
      go.SetCustomGeometryFilter((RhinoObject o, GeometryBase g, ComponentIndex i) => g.GetType().Name == "TextEntity");
      // With AcceptNothing, pressing Enter ends the prompt with no objects; textObjects then stays
      // empty and the command returns Cancel.
      go.AcceptNothing(true);
      go.EnableHighlight(true);
      // Pre-selected objects are kept on entry and left selected on exit.
      go.EnableClearObjectsOnEntry(false);
      go.EnableUnselectObjectsOnExit(false);

      go.DeselectAllBeforePostSelect = false;
      // Both toggles start true, which shows as the "Yes" value.
      var optionDeleteInput = new OptionToggle(
        true,
        Localization.LocalizeCommandOptionValue("No", 4144),
        Localization.LocalizeCommandOptionValue("Yes", 4265));
      go.AddOptionToggle(Localization.LocalizeCommandOptionName("DeleteInput", 4142), ref optionDeleteInput);
      var optionSelectAfterCreation = new OptionToggle(
        true,
        Localization.LocalizeCommandOptionValue("No", 4266),
        Localization.LocalizeCommandOptionValue("Yes", 4267));
      go.AddOptionToggle(
        Localization.LocalizeCommandOptionName("SelectAfterCreation", 4143),
        ref optionSelectAfterCreation);

      var textObjects = new List<TextObject>();

      go.SetCommandPrompt(Localization.LocalizeString("Select text annotations to explode.", 4087));

      GetResult getResult;
      //Get text objects to explode from the input.  After an option is
      //changed, pre-selection is turned off before asking again.
      while (true)
      {
        // GetMultiple(1, 0) asks for at least one object with no upper limit.
        getResult = go.GetMultiple(1, 0);
        if (getResult != GetResult.Option)
          break;

        go.EnablePreSelect(false, true);
      }

      if (getResult == GetResult.Object)
      {
        for (var i = 0; i < go.ObjectCount; i++)
        {
          // Convert select object so an object reference.
          var objref = go.Object(i);
          if (objref == null)
          {
            // A null reference aborts the whole command, even if other objects were already
            // collected.
            return Result.Failure;
          }

          // Picked objects that are not TextObject are skipped without a message.
          if (objref.Object() is TextObject textObject)
          {
            textObjects.Add(textObject);
          }
        }
      }
      //No valid input
      if (textObjects.Count < 1)
      {
        return Result.Cancel;
      }

      // Delete the input after explosion if requested.
      var deleteInput = optionDeleteInput.CurrentValue;
      var newIds = new List<System.Guid>();
      var explodedTextCount = 0;
      var unexplodedTextCount = 0;
      var wasWrapped = false;

      foreach (var textObject in textObjects)
      {
        if (textObject.Geometry is TextEntity textEntity)
        {
          var lineEntries = SplitRunsIntoLines(textEntity.GetTextRuns())
            .Select(entry => (entry.Index, Runs: TrimTextRuns(entry.Runs)))
            .Where(entry => entry.Runs.Count > 0 && entry.Runs.Any(r => r.RunType == TextRunType.Text && !string.IsNullOrWhiteSpace(r.Text)))
            .ToList();

          var textHeight = textEntity.TextHeight;
          // One visual row of spacing, before dimension scale. For example, text height 2.5 with
          // LineSpaceScale 1 gives 2.5 * 1 * 1.6 = 4.0.
          var lineFeed = textHeight * textEntity.LineSpaceScale * 1.6;

          // Text with zero or one visible line is not exploded. A single line that wraps onto
          // several rows only sets the note about wrapped text.
          if (lineEntries.Count < 2)
          {
            unexplodedTextCount++;
            if (lineEntries.Count == 1 && textEntity.TextIsWrapped && VisualLineCount(LineText(textEntity, lineEntries[0].Runs), textHeight, lineFeed) > 1)
            {
              wasWrapped = true;
            }
          }
          else
          {
            var basePlane = textEntity.Plane;
            var verticalStep = lineFeed * textEntity.DimensionScale;
            // The whole block's justification shift is measured once from the source entity and
            // compared with each line's own shift below.
            var shift0 = VerticalJustificationShift(textEntity);

            var visualRow = 0;
            var previousLineIndex = -1;
            foreach (var entry in lineEntries)
            {
              visualRow += entry.Index - previousLineIndex - 1;

              var lineText = LineText(textEntity, entry.Runs);
              var lineRows = VisualLineCount(lineText, textHeight, lineFeed);
              if (lineRows > 1 && textEntity.TextIsWrapped)
              {
                wasWrapped = true;
              }

              // Keep each line anchored at its first visual row, exactly like the
              // input text: justification shifts a line by its own box geometry, so
              // undo the difference between this line's shift and the block's shift.
              var delta = (shift0 - VerticalJustificationShift(lineText)) * textEntity.DimensionScale;

              var linePlane = basePlane;
              // The origin moves down the plane's Y axis. For example, verticalStep 4, visualRow 2
              // and delta 0 move it 8 units down; a positive delta moves it back up by that
              // amount.
              linePlane.Origin = basePlane.Origin - basePlane.YAxis * (verticalStep * visualRow - delta);
              // The plane is set after VisualLineCount and VerticalJustificationShift ran, because
              // VisualLineCount resets lineText's plane to world XY.
              lineText.Plane = linePlane;

              // Each new annotation takes the source object's attributes. An add that returns
              // Guid.Empty is left out of newIds and of the reported count.
              var newid = doc.Objects.AddText(lineText, textObject.Attributes);
              if (newid != System.Guid.Empty)
              {
                newIds.Add(newid);
              }

              // A wrapped line occupies lineRows rows, so the next line starts below all of them.
              visualRow += lineRows;
              previousLineIndex = entry.Index;
            }
            explodedTextCount++;
            // Only exploded sources are deleted, and only after all of their lines were added;
            // unexploded text is never removed.
            if (deleteInput)
            {
              doc.Objects.Delete(textObject);
            }
          }
        }
      }

      if (optionSelectAfterCreation.CurrentValue)
      {
        // Ids whose object can no longer be found are skipped.
        foreach (var id in newIds)
        {
          var rhobj = doc.Objects.FindId(id);
          if (rhobj != null)
            rhobj.Select(true);
        }
      }

      // The message depends on the mix: exactly one selected, all exploded, none exploded, or some
      // of each.
      var selectedCount = explodedTextCount + unexplodedTextCount;
      if (selectedCount == 1)
      {
        RhinoApp.WriteLine(explodedTextCount == 1
          ? string.Format(Localization.LocalizeString("Exploded the text annotation into {0} text annotations.", 4088), newIds.Count)
          : Localization.LocalizeString("The text annotation has no line breaks and was not exploded.", 4125));
      }
      else if (unexplodedTextCount == 0)
      {
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Exploded {0} text annotations into {1} text annotations.", 4129), explodedTextCount, newIds.Count));
      }
      else if (explodedTextCount == 0)
      {
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("The {0} text annotations have no line breaks and were not exploded.", 4134), unexplodedTextCount));
      }
      else
      {
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Exploded {0} of {1} text annotations into {2} text annotations.", 4136), explodedTextCount, selectedCount, newIds.Count));
        RhinoApp.WriteLine(unexplodedTextCount == 1
          ? Localization.LocalizeString("The other one has no line breaks and was not exploded.", 4139)
          : string.Format(Localization.LocalizeString("The other {0} have no line breaks and were not exploded.", 4140), unexplodedTextCount));
      }

      if (wasWrapped)
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Text is split at line breaks only; wrapped lines stay together.", 4141));
      }

      doc.Views.Redraw();
      return Result.Success;
    }

    // Groups the runs by line, without taking dimension/paper scaling into account.
    // The returned index is the line's position within the original text.
    private static List<(int Index, List<TextRun> Runs)> SplitRunsIntoLines(IList<TextRun> textRuns)
    {
      // Each entry pairs the line's position in the source text with the runs that belong to it.
      var result = new List<(int Index, List<TextRun> Runs)>();
      var current = new List<TextRun>();
      var lineIndex = 0;

      foreach (var run in textRuns)
      {
        switch (run.RunType)
        {
          // Only real line breaks end a block; the word breaks of a wrapped line stay in it.
          case TextRunType.NewLine:
          case TextRunType.NewParagraph:
            // The current list is handed to the result and a fresh one is started, so each entry
            // owns its own list.
            result.Add((lineIndex, current));
            current = new List<TextRun>();
            lineIndex++;
            break;
          // Table cell breaks stay within one visual line.
          case TextRunType.MajorCellBreak:
          case TextRunType.MinorCellBreak:
          case TextRunType.NextRowOffset:
            // Cell and row break runs are dropped rather than added, so table pieces join the
            // surrounding line.
            break;
          default:
            current.Add(run);
            break;
        }
      }
      // The last line is always added, so n breaks give n + 1 entries; empty input gives a single
      // entry with an empty list.
      result.Add((lineIndex, current));
      return result;
    }

    // Rebuilds a text entity for a single block: the source entity with the block's runs.
    private static TextEntity LineText(TextEntity textEntity, List<TextRun> runs)
    {
      // The duplicate keeps the source's settings. Its parent dimension style is set from the
      // source before its runs are replaced with this line's runs.
      var lineText = textEntity.Duplicate() as TextEntity;
      lineText.ParentDimensionStyle = textEntity.ParentDimensionStyle;
      lineText.SetTextRuns(runs);
      return lineText;
    }

    // Number of visual lines the block occupies, including 'word wrap at dimension line' wrapping.
    private static int VisualLineCount(TextEntity textEntity, double textHeight, double lineFeed)
    {
      // This changes the caller's entity: its plane is reset to world XY so the bounding box is
      // measured in plain X and Y.
      textEntity.Plane = Plane.WorldXY;
      var bbox = textEntity.GetBoundingBox(true);
      var height = bbox.IsValid ? bbox.Max.Y - bbox.Min.Y : textHeight;
      // Rows are 1 plus the extra height divided by lineFeed, rounded. For example, height 6.5,
      // text height 2.5 and lineFeed 4 give 1 + round(1) = 2. An invalid box, or a negative
      // result, yields 1.
      return System.Math.Max(1, 1 + (int)System.Math.Round((height - textHeight) / lineFeed));
    }

    // Vertical shift the TextJustification runs apply to the block.
    private static double VerticalJustificationShift(TextEntity textEntity)
    {
      // Top alignment is the reference the shift is measured against, so its shift is zero.
      if (textEntity.TextVerticalAlignment == TextVerticalAlignment.Top)
        return 0;

      // The measurement uses a duplicate, so the caller's alignment and plane stay untouched.
      var laid_out = textEntity.Duplicate() as TextEntity;
      laid_out.ParentDimensionStyle = textEntity.ParentDimensionStyle;
      laid_out.Plane = Plane.WorldXY;

      var justified_bbox = laid_out.GetBoundingBox(true);
      laid_out.TextVerticalAlignment = TextVerticalAlignment.Top;
      var top_bbox = laid_out.GetBoundingBox(true);

      // The shift is the top of the justified box minus the top of the top-aligned box. For
      // example, tops at 5 and 0 give 5. If either box is invalid, the shift is 0.
      return justified_bbox.IsValid && top_bbox.IsValid ? justified_bbox.Max.Y - top_bbox.Max.Y : 0;
    }

    private bool TextRunIsEmpty(TextRun textRun)
    {
      // Any run that is not Text counts as empty, as does a Text run holding only whitespace.
      return textRun.RunType != TextRunType.Text || textRun.RunType == TextRunType.Text && string.IsNullOrWhiteSpace(textRun.Text);
    }

    /// <summary>
    /// Removes leading and trailing empty text runs
    /// </summary>
    private List<TextRun> TrimTextRuns(IList<TextRun> textRuns)
    {
      // Empty runs are skipped from the front, the list is reversed and skipped again, then
      // reversed back. Inner empty runs stay, so [space, "A", space, "B", space] becomes ["A",
      // space, "B"].
      return textRuns.SkipWhile(TextRunIsEmpty).Reverse().SkipWhile(TextRunIsEmpty).Reverse().ToList();
    }
  }
}
