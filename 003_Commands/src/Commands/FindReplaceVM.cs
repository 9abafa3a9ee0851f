/*
 * Finds and replaces regular-expression matches in the text of selected annotations (text,
 * leaders, dimensions) and text dots, from a panel or from command-line options. FindReplaceVM
 * keeps the find and replace strings and the search options. Its click handlers call
 * StringFinder.Find to advance a cursor (object index, current match, skip length) and
 * StringFinder.Replace to edit the matched object and commit it. StringFinder searches a list of
 * object serial numbers that SetSelectedObjects fills; that call has to come before any search.
 * Changing an option or the find string resets the cursor, so the next search starts at the first
 * object.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using Eto.Drawing;
using System.Text.RegularExpressions;
using Rhino.Geometry;
using Rhino.DocObjects;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands
{
	class FindReplaceVM : ViewModel
	{
    public string InfoString { get; set; }

    // History of what was entered in the text combo boxes
    static ObservableCollection<string> m_find_strings = new ObservableCollection<string>();
    /// <summary>
    /// Static, so the history is shared by every instance; SaveFindString adds new entries at the
    /// front.
    /// </summary>
    public ObservableCollection<string> FindStrings => m_find_strings;

    static ObservableCollection<string> m_repl_strings = new ObservableCollection<string>();
    public ObservableCollection<string> ReplaceStrings => m_repl_strings;

    string m_find_string = "";
    string m_repl_string = "";
      
    /// <summary>
    /// Rebuilds the GetOption on each pass so the option defaults show the current state, and
    /// repeats while the user picks options. Method is offered only while Locate is on; otherwise
    /// methodIndex stays -1.
    /// </summary>
    public void RunScripted()
    {
      string sYes = Localization.LocalizeString("Yes", 2874);
      string sNo = Localization.LocalizeString("No", 3417);
      GetResult res = GetResult.Option;
      while (GetResult.Option == res)
      {
        GetOption go = new GetOption();
        go.SetCommandPrompt(Localization.LocalizeString("Find text", 3418)); 
        OptionString sFind = new OptionString(m_find_string);
        int findStringIndex = go.AddOptionString(Localization.LocalizeCommandOptionName("Find", 3423), ref sFind, Localization.LocalizeString("Enter string to find", 3419));

        OptionString sRepl = new OptionString(m_repl_string);
        int replStringIndex = go.AddOptionString(Localization.LocalizeCommandOptionName("Replace", 3424), ref sRepl, Localization.LocalizeString("Enter string to replace with", 3420));

        int findNextIndex = go.AddOption(Localization.LocalizeCommandOptionName("FindNext", 3425));
        int selectAllIndex = go.AddOption(Localization.LocalizeCommandOptionName("SelectAll", 3426));
        int replaceIndex = go.AddOption(Localization.LocalizeCommandOptionName("Replace", 3427));
        int replaceAllIndex = go.AddOption(Localization.LocalizeCommandOptionName("ReplaceAll", 3428));

        // The first label is the false state and the second the true state, so CurrentValue true
        // means Yes.
        OptionToggle oMatchCase = new OptionToggle(MatchCase, sNo, sYes);
        int matchCaseToggleIndex = go.AddOptionToggle(Localization.LocalizeCommandOptionName("MatchCase", 3429), ref oMatchCase);

        OptionToggle oWholeWord = new OptionToggle(WholeWord, sNo, sYes);
        int wholeWordToggleIndex = go.AddOptionToggle(Localization.LocalizeCommandOptionName("WholeWord", 3430), ref oWholeWord);

        OptionToggle oLocate = new OptionToggle(Locate, sNo, sYes);
        int locateToggleIndex = go.AddOptionToggle(Localization.LocalizeCommandOptionName("Locate", 3431), ref oLocate);

        int methodIndex = -1;
        // Zoom false means Pan and true means Zoom when an object is located.
        OptionToggle oMethod =
            new OptionToggle(Zoom, Localization.LocalizeString("Pan", 3421), Localization.LocalizeString("Zoom", 3422));
        if (Locate)
          methodIndex = go.AddOptionToggle(Localization.LocalizeCommandOptionName("Method", 3432), ref oMethod);

        res = go.Get();

        // FindString goes through its property, which resets the finder. The replace string is
        // written straight to the field.
        int option = go.OptionIndex();
        if (findStringIndex == option)
          FindString = sFind.CurrentValue;
        else if (replStringIndex == option)
          m_repl_string = sRepl.CurrentValue;
        else if (findNextIndex == option)
          FindNextClicked();
        else if (selectAllIndex == option)
          SelectAllClicked();
        else if (replaceIndex == option)
          ReplaceNextClicked();
        else if (replaceAllIndex == option)
          ReplaceAllClicked();
        else if (matchCaseToggleIndex == option)
          MatchCase = oMatchCase.CurrentValue;
        else if (wholeWordToggleIndex == option)
          WholeWord = oWholeWord.CurrentValue;
        else if (locateToggleIndex == option)
          Locate = oLocate.CurrentValue;
        else if (methodIndex == option)
          Zoom = oMethod.CurrentValue;
      }
    }

    /// <summary>
    /// Binds the finder to a document serial number; the objects to search arrive later through
    /// SetSelectedObjects.
    /// </summary>
    public FindReplaceVM(uint doc_sn)
    {
      Finder = new StringFinder(doc_sn);
    }

		public void SetSelectedObjects(List<ObjRef> orefs)
		{
			Finder?.SetSelectedObjects(orefs);
		}
    StringFinder.FindPositions FindPositions { get; set; }

    StringFinder Finder { get; }

    /// <summary>
    /// The value is stored in plugin settings. The setter resets the cursor even when the value is
    /// unchanged.
    /// </summary>
    public bool MatchCase
    {
      get { return GetSetting(nameof(MatchCase), false); }
      set 
      { 
        string name = nameof(MatchCase);
        if (SetSetting(name, value))
        {
          RaisePropertyChanged(name);
          RaisePropertyChanged(nameof(CanFind));
        }

        // reset search
        Finder.CurrentObjIdx = 0;
        Finder.CurrentMatch = null;
      }
    }

    public bool WholeWord
    {
      get { return GetSetting(nameof(WholeWord), false); }
      set 
      {
        string name = nameof(WholeWord);
        if (SetSetting(name, value))
        {
          RaisePropertyChanged(name);
          RaisePropertyChanged(nameof(CanFind));
        }

        // reset search
        Finder.CurrentObjIdx = 0;
        Finder.CurrentMatch = null;
      }
    }

    static string Key => "FindText";
    /// <summary>
    /// Every option is a boolean stored under the "FindText" child of the plugin settings.
    /// </summary>
    static bool GetSetting(string propertyName, bool defaultValue)
    {
      var settings = CommandsPlugIn.Instance.Settings;
      return settings.AddChild(Key).GetBool(propertyName ?? "", defaultValue);
    }

    /// <summary>
    /// Writes only when the value differs from the stored one (read with default false). It returns
    /// true only then, so callers raise PropertyChanged just on a real change.
    /// </summary>
    public static bool SetSetting(string propertyName, bool value)
    {
      bool rc = false;
      if (value != GetSetting(propertyName, false))
      {
        var settings = CommandsPlugIn.Instance.Settings;
        settings.AddChild(Key).SetBool(propertyName ?? "", value);
        rc = true;
      }
      return rc;
    }

    public bool Locate
    {
      get { return GetSetting(nameof(Locate), false); }
      set { if( SetSetting(nameof(Locate), value)) RaisePropertyChanged(nameof(Locate)); }
    }

    public bool Zoom
    {
      get { return GetSetting(nameof(Zoom), false); }
      set { if (SetSetting(nameof(Zoom), value)) RaisePropertyChanged(nameof(Zoom)); }
    }

    /// <summary>
    /// Every assignment restarts the search at the first object, even when the text is unchanged.
    /// </summary>
    public string FindString
    {
      get { return m_find_string; }
      set
      {
        if (SetProperty(value, ref m_find_string))
          RaisePropertyChanged(nameof(CanFind));

        Finder.ResetFind();
      }
    }

    public string ReplString
    {
      get { return m_repl_string; }
      set { SetProperty(value, ref m_repl_string); }
    }

    public bool CanFind
    {
      // A null string yields null > 0, which is false, so both null and empty disable Find.
      get { return (FindString?.Length > 0); }
    }

    /// <summary>
    /// Replace is available only while a successful match is pending.
    /// </summary>
    public bool CanReplace => (Finder.CurrentMatch?.Success ?? false);

    /// <summary>
    /// Clears the selection, records history and advances one match. At the end of the list Find
    /// resets the cursor, so the next click starts over.
    /// </summary>
    public void FindNextClicked()
    {
      // deselect any selected objects
      RhinoDoc.FromRuntimeSerialNumber(Finder.DocSn)?.Objects.UnselectAll();

      SaveFindString();
      if (Find())
        SelectOrLocate();
      RhinoDoc.FromRuntimeSerialNumber(Finder.DocSn)?.Views.Redraw();

      RaisePropertyChanged(nameof(CanReplace));
    }

    /// <summary>
    /// Counts matches, not objects: an object with three matches counts three and is selected each
    /// time. At the end Find resets CurrentMatch to null, which ends the loop.
    /// </summary>
    public void SelectAllClicked()
    {
      int nmatch = 0;

      // deselect any selected objects
      RhinoDoc.FromRuntimeSerialNumber(Finder.DocSn)?.Objects.UnselectAll();

      SaveFindString();
      do
      {
        if (Find())
        {
          nmatch++;
          // find all and select rather than call SelectOrLocate()
          Finder.ObjectAt(Finder.CurrentObjIdx)?.Select(true);
        }
      }
      while (Finder.CurrentMatch != null && Finder.CurrentMatch.Success);

      RhinoDoc.FromRuntimeSerialNumber(Finder.DocSn)?.Views.Redraw();
      RhinoApp.WriteLine(Localization.LocalizeString("Found {0} occurrences.", 1309), nmatch);
    }

    /// <summary>
    /// When no match is pending it searches first, then replaces that match and moves on to select
    /// the next one.
    /// </summary>
    public void ReplaceNextClicked()
    {
      if (Finder == null)
        return;
      
      SaveFindString();
      SaveReplaceString();

      if (Finder.CurrentMatch == null)
        Find();
      
      if (Finder.CurrentMatch == null)
        return;
      
      // deselect any selected objects
      RhinoDoc.FromRuntimeSerialNumber(Finder.DocSn)?.Objects.UnselectAll();

      if (Finder.Replace(FindString, ReplString))
        RhinoApp.WriteLine(Localization.LocalizeString("Replace '{0}' with '{1}'.", 1310),
          Finder.LastMatch?.Value, Finder.LastMatch?.Result(ReplString));

      // The search resumes after the inserted text. Replacing "cat" at 0 with "cats" makes the
      // next search start at 4, so the new text is never matched again.
      Find();
      SelectOrLocate();
      RhinoDoc.FromRuntimeSerialNumber(Finder.DocSn)?.Views.Redraw();

      RaisePropertyChanged(nameof(CanReplace));
    }

    /// <summary>
    /// Alternates replace and find until no match remains. A replace that changes nothing is not
    /// counted but still advances, because Find skips past the match.
    /// </summary>
    public void ReplaceAllClicked()
    {
      if (Finder == null)
        return;
      
      SaveFindString();
      SaveReplaceString();

      if (Finder.CurrentMatch == null)
        Find();
      
      if (Finder.CurrentMatch == null)
        return;

      // deselect any selected objects
      RhinoDoc.FromRuntimeSerialNumber(Finder.DocSn)?.Objects.UnselectAll();

      int n = 0;
      do
      {
        if (Finder.Replace(FindString, ReplString))
          n++;

        Find();
      }
      while (Finder.CurrentMatch != null && Finder.CurrentMatch.Success);
      RhinoApp.WriteLine(Localization.LocalizeString("Replaced {0} occurrences.", 1311), n);
      RhinoDoc.FromRuntimeSerialNumber(Finder.DocSn)?.Views.Redraw();

      RaisePropertyChanged(nameof(CanReplace));
    }

    /// <summary>
    /// Ignores empty strings and duplicates and puts new entries first.
    /// </summary>
    private void SaveFindString()
    {
      string str = FindString;
      if (str != null && str.Length > 0 && !FindStrings.Contains(str))
        FindStrings.Insert(0, str);
    }

    private void SaveReplaceString()
    {
      string str = ReplString;
      if (str != null && str.Length > 0 && !ReplaceStrings.Contains(str))
        ReplaceStrings.Insert(0, str);
    }

		void SelectOrLocate()
		{
			if (Finder.CurrentMatch != null && Finder.CurrentMatch.Success)
			{
				if (Locate)
					LocateObject(Finder.ObjectAt(Finder.CurrentObjIdx));

				Finder.ObjectAt(Finder.CurrentObjIdx)?.Select(true);
				RaisePropertyChanged(nameof(CanReplace));
			}
		}

    /// <summary>
    /// Case-insensitive unless MatchCase is set. A miss prints the end message and resets the
    /// cursor, so searching wraps to the first object.
    /// </summary>
    bool Find()
    {
      if (Finder == null)
        return false;

      RegexOptions options = MatchCase ? RegexOptions.None : RegexOptions.IgnoreCase;
      bool match = Finder.Find(FindString, options, WholeWord);
      if (match)
        RhinoApp.WriteLine(Localization.LocalizeString("Matched '{0}' in object {1}, position {2}.", 1312),
          Finder.CurrentMatch.Value, Finder.CurrentObjIdx, Finder.CurrentMatch.Index);
      else
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Reached the end of the selected annotations.", 1365));
        Finder.ResetFind();
      }
      return match;
    }

    /// <summary>
    /// Zoom fits the view to the object's bounding box; Pan moves the camera target to its center.
    /// </summary>
    void LocateObject(RhinoObject obj)
    {
      GeometryBase geom = obj?.Geometry;
      if (geom != null)
      {
        BoundingBox bbox = geom.GetBoundingBox(false);
        RhinoDoc doc = RhinoDoc.FromRuntimeSerialNumber(Finder.DocSn);
        if (Zoom)
          doc?.Views.ActiveView?.ActiveViewport.ZoomBoundingBox(bbox);
        else
          doc?.Views.ActiveView?.ActiveViewport.SetCameraTarget(bbox.Center, true);

        doc?.Views.Redraw();
      }
    }
  }

  /// <summary>
  /// Utility class for multiple calls to Regex.Find
  /// </summary>
  class StringFinder
  {
    /// <summary>
    /// Run index and offset within that run for the first and last characters of the text to
    /// change; these positions are passed to RunReplace.
    /// </summary>
    public class FindPositions
    {
      public int m_start_run_idx = 0;
      public int m_start_run_pos = 0;
      public int m_end_run_idx = 0;
      public int m_end_run_pos = 0;
    }

    /// <summary>
    /// Runtime serial numbers of the annotations and text dots to search, in selection order.
    /// Annotations or dots from another document get a 0 entry.
    /// </summary>
    List<uint> m_obj_ids;
    /// <summary>
    /// Flat triples of run index, start offset in the plain text and run length.
    /// GetPlainTextWithRunMap refills it for each text or leader that Find reads.
    /// </summary>
    int[] m_runmap;

    public StringFinder(uint doc_sn)
    {
      DocSn = doc_sn;
    }

    public uint DocSn { get; set; }

    public void ResetFind()
    {
      CurrentObjIdx = 0;
      CurrentMatch = null;
    }

    /// <summary>
    /// Rebuilds the object list without resetting the cursor.
    /// </summary>
    public void SetSelectedObjects(List<ObjRef> orefs)
    {
      m_obj_ids = new List<uint>(orefs.Count);
      foreach (ObjRef oref in orefs)
      {
        RhinoObject o = oref.Object();
        if (o == null)
          continue;

        if (o.ObjectType == ObjectType.Annotation)
        {
          AnnotationObjectBase a = o as AnnotationObjectBase;
          uint sn = a.Document?.RuntimeSerialNumber ?? 0;
          if (a == null || sn != DocSn)
          {
            // we need to keep the index aligned with the orefs
            m_obj_ids.Add(0);
            continue;
          }
          m_obj_ids.Add(a.RuntimeSerialNumber);
        }
        else if (o.ObjectType == ObjectType.TextDot)
        {
          TextDotObject td = o as TextDotObject;
          uint sn = td.Document?.RuntimeSerialNumber ?? 0;
          if (td == null || sn != DocSn)
          {
            // we need to keep the index aligned with the orefs
            m_obj_ids.Add(0);
            continue;
          }
          m_obj_ids.Add(td.RuntimeSerialNumber);
        }
      }
    }

    public int ObjCount
    {
      get
      {
        int cnt = 0;
        if (m_obj_ids != null)
        {
          cnt = m_obj_ids.Count; 
        }
        return cnt;
      }
    }

    public int CurrentObjIdx { get; set; }

    public Match CurrentMatch { get; set; }

    public Match LastMatch { get; set; }

    public int LastReplaceLength { get; set; }

    /// <summary>
    /// Out-of-range indices return null; otherwise the object is looked up by serial number on each
    /// call.
    /// </summary>
    public RhinoObject ObjectAt(int i)
    {
      RhinoObject rc = null;
      if (i >= 0 && i < ObjCount)
        rc = RhinoObject.FromRuntimeSerialNumber(m_obj_ids[i]);
      return rc;
    }

    /// <summary>
    /// Scans the triples for the run whose span contains pos. With map [0,0,5, 1,5,4], pos 7 gives
    /// run 1, offset 2. Returns false when no run contains pos.
    /// </summary>
    bool FindPositionInMap(int pos, ref int run_i, ref int run_pos)
    {
      bool rc = false;

      int maplen = m_runmap?.Length ?? 0;
      // i < maplen-2 ensures a complete triple is read.
      for( int i = 0; i<(maplen-2); i+=3)
      {
        run_i = m_runmap[i];
        int start = m_runmap[i+1];
        int runlen = m_runmap[i+2];

        if (pos >= start && pos < start + runlen)
        {
          run_pos = pos - start;
          rc = true;
          break;
        }
      }
      return rc;
    }

    /// <summary>
    /// Continues from the pending match: the search starts at its index plus LastReplaceLength,
    /// which is the match length or, after a replace, the replacement length, and one more after
    /// an empty match. Later objects are searched from position 0.
    /// </summary>
    public bool Find(string find_string, RegexOptions options, bool whole_word)
    {
      bool match = false;

      // get start position in current string
      LastMatch = CurrentMatch;
      int startIndex = 0;
      // Previous match at 4 with length 3 starts the search at 7. An empty match at 4 starts it at
      // 5, so the same empty match is not found again.
      if (LastMatch != null)
        startIndex = LastMatch.Index+LastReplaceLength+(LastMatch.Length == 0 ? 1 : 0);

      // The computed start index applies only to the first object; later objects are searched from
      // 0.
      for (int objIdx=CurrentObjIdx; objIdx<ObjCount; objIdx++, startIndex = 0)
      {
        string str = null;

        RhinoObject rh_obj = ObjectAt(objIdx);
        if (rh_obj == null)
          continue;

        if (rh_obj.ObjectType == ObjectType.Annotation)
        {
          AnnotationObjectBase annobj = rh_obj as AnnotationObjectBase;
          if (annobj == null)
            continue;
          AnnotationBase annbase = annobj.AnnotationGeometry;

          if (annbase != null)
          {
            // Text and leaders also produce a run map, which Replace needs for run-level edits.
            // Other dimensions use their user text and carry no map.
            if (annbase.AnnotationType == AnnotationType.Text ||
                annbase.AnnotationType == AnnotationType.Leader)
            {
              str = annbase.GetPlainTextWithRunMap(ref m_runmap);
            }
            else
            {
              Dimension dimension = annbase as Dimension;
              if (dimension != null)
                str = dimension.PlainUserText;
            }
          }
        }
        else if (rh_obj.ObjectType == ObjectType.TextDot)
        {
          TextDotObject td_obj = rh_obj as TextDotObject;
          if (td_obj == null)
            continue;
          TextDot tdot = td_obj.Geometry as TextDot;
          if (tdot != null)
            str = tdot.Text;
        }
        
        if (str != null)
        {
          string pattern;
          // The find string is used as a regular expression, so "a.c" also matches "abc".
          if (whole_word)
            pattern = "\\b" + find_string + "\\b";
          else
            pattern = find_string;
          
          // A start at or past the end of the text leaves no room for a match; CurrentMatch is
          // cleared and the next object is tried.
          int length = str.Length - startIndex;
          if( str != null && pattern != null && length > 0)
          {
            Regex regex;
            try
            {
              regex = new Regex(pattern, options);
              // Index is relative to the whole string, not to startIndex.
              CurrentMatch = regex.Match(str, startIndex, length);

              if (CurrentMatch != null && CurrentMatch.Success)
              {
                CurrentObjIdx = objIdx;
                // A plain Find later skips the matched text; Replace overwrites this with the
                // replacement length.
                LastReplaceLength = CurrentMatch.Length;
              }
              else
                continue;

            }
            catch (ArgumentException)
            {
              // An invalid pattern stops the search with false and leaves CurrentMatch as it was.
              return false;
            }
            break;
          }
          else // no need to try regex
          {
            CurrentMatch = null;
          }
        }
      }

      // When no object matched, CurrentMatch is null or holds an unsuccessful match, so the result
      // is false.
      if (CurrentMatch != null && CurrentMatch.Success)
        match = true;

      return match;
    }

    /// <summary>
    /// Edits only the object at CurrentObjIdx, and only while a successful match is pending. After
    /// a commit it stores the object's serial number and sets LastReplaceLength to the replacement
    /// length.
    /// </summary>
    public bool Replace(string find_string, string repl_string)
    {
      bool replaced = false;

      // There has to be an active match to allow a replacement
      if (CurrentMatch != null && CurrentMatch.Success)
      {	
        RhinoObject rh_obj = ObjectAt(CurrentObjIdx);
        if (rh_obj == null)
          return replaced;

        if (rh_obj.ObjectType == ObjectType.Annotation)
        {
          AnnotationBase anno_base = rh_obj?.Geometry as AnnotationBase;
          if (anno_base == null)
            return replaced;

          // let's not bother with a replacement if the strings are the same
          string new_string = CurrentMatch.Result(repl_string);
          string old_string = CurrentMatch.Value;
          if (new_string == old_string)
            return false;

          bool changed = false;
          var runFindPos = new FindPositions();

          // Get positions in runmap before Replace deletes the old string
          int startRunPos = 0;
          int nTruncateFront = 0;
          int nTruncateBack = 0;
          // For text and leaders only the changed middle is replaced across runs. For "cat"→"cut",
          // prefix 1 and suffix 1 give start and end at Index+1, and the inserted text is "u".
          if( (anno_base.AnnotationType == AnnotationType.Text || 
              anno_base.AnnotationType == AnnotationType.Leader) &&
              GetChangedRange(old_string, new_string, out startRunPos, out nTruncateBack) &&
              FindPositionInMap(CurrentMatch.Index+startRunPos, ref runFindPos.m_start_run_idx, ref runFindPos.m_start_run_pos) &&
              FindPositionInMap(CurrentMatch.Index + old_string.Length - nTruncateBack - 1, ref runFindPos.m_end_run_idx, ref runFindPos.m_end_run_pos))
          {
            string newText = new_string.Substring(startRunPos, new_string.Length - startRunPos - nTruncateBack);
            changed = anno_base.RunReplace(newText, 
              runFindPos.m_start_run_idx, runFindPos.m_start_run_pos, 
              runFindPos.m_end_run_idx, runFindPos.m_end_run_pos);
          }
          else
          {
            // Dimensions, or text whose run positions cannot be found, get the whole plain text
            // rebuilt: the part before the match, the replacement, then the rest.
            Dimension dimension = anno_base as Dimension;
            string old_plain = null;
            if (dimension != null)
              old_plain = dimension.PlainUserText;
            else if( anno_base != null)
              old_plain = anno_base.PlainTextWithFields;

            if (old_plain != null)
            {
              string newText = old_plain.Substring(0, CurrentMatch.Index);
              newText += new_string;
              if (CurrentMatch.Index + CurrentMatch.Length < old_plain.Length)
                newText += old_plain.Substring(CurrentMatch.Index + CurrentMatch.Length);

              anno_base.PlainText = newText;
              changed = true;
            }
          }

          if (changed)
          {
            string v = CurrentMatch.Value;
            string r = CurrentMatch.Result(repl_string);
            // these guards are making sure something actually got replaced
            if (v != r)
            {
              // Counts as replaced only if the changed geometry is committed back to the document.
              if (rh_obj.CommitChanges())
              {
                m_obj_ids[CurrentObjIdx] = rh_obj.RuntimeSerialNumber;
                LastMatch = CurrentMatch;
                // Makes the next Find skip the inserted text instead of the old match length.
                LastReplaceLength = new_string.Length;
                replaced = true;
              }
            }
          }
        }
        else if (rh_obj.ObjectType == ObjectType.TextDot)
        {
          TextDot tdot = rh_obj?.Geometry as TextDot;
          if (tdot == null)
            return replaced;

          string new_string = CurrentMatch.Result(repl_string);
          string old_string = CurrentMatch.Value;
          if (new_string == old_string)
            return false;

          bool changed = false;
          if (!string.IsNullOrEmpty(tdot.Text))
          {
            string old_plain = tdot.Text;
            string newText = old_plain.Substring(0, CurrentMatch.Index);
            newText += new_string;
            if (CurrentMatch.Index + CurrentMatch.Length < old_plain.Length)
              newText += old_plain.Substring(CurrentMatch.Index + CurrentMatch.Length);

            tdot.Text = newText;
            changed = true;
          }

          if (changed)
          {
            string v = CurrentMatch.Value;
            string r = CurrentMatch.Result(repl_string);
            // these guards are making sure something actually got replaced
            if (v != r)
            {
              if (rh_obj.CommitChanges())
              {
                m_obj_ids[CurrentObjIdx] = rh_obj.RuntimeSerialNumber;
                LastMatch = CurrentMatch;
                LastReplaceLength = new_string.Length;
                replaced = true;
              }
            }
          }
        }
      }
      return replaced;
    }

    /// <summary>
    /// Finds the unchanged common prefix and suffix, not overlapping within the shorter string.
    /// Returns false only for empty old or null new text.
    /// </summary>
    static bool GetChangedRange(string oldstring, string newstring, out int prefix, out int suffix)
    {
      prefix = 0;
      suffix = 0;
      if (string.IsNullOrEmpty(oldstring) || newstring == null)
        return false;

      int minLen = Math.Min(oldstring.Length, newstring.Length);

      // determine the length of the unchanged prefix
      for (prefix = 0; prefix < minLen && oldstring[prefix] == newstring[prefix]; prefix++)
      {
      }

      // determine the length of the unchanged suffix
      for (suffix = 0; suffix < (minLen-prefix) && 
        oldstring[oldstring.Length-1-suffix] == newstring[newstring.Length - 1 - suffix]; 
        suffix++)
      {
      }

      // For a pure insertion the prefix and suffix cover the whole old string, so one is shrunk to
      // keep at least one old character in range. "cat"→"cart" gives prefix 2 and suffix 1; suffix
      // drops to 0, "t" is replaced by "rt".
      if (prefix + suffix == oldstring.Length)
      {
        if (0 < suffix)
          suffix--;
        else
          prefix--;
      }

      return true;
		}

	}
}
