/*
 * Lets the user pick an annotation and applies one formatting change to its text. RunCommand
 * prompts in a loop, and each list pick or toggle flip updates the fields and prompts again;
 * choosing Font also asks for a face name. The loop ends on the first result that is not an
 * option, and only an object pick goes on to the edit, commit and redraw.
 */
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.DocObjects;

namespace Commands.Commands.Developer.Galrivel
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestBoldCommand : Command
  {
    public override string EnglishName => "TestBold";
    /// <summary>
    /// One yes/no state shared by every format type; Font passes it to SetFacename along with the
    /// name.
    /// </summary>
    bool bold = true;
    string currentfacename = "Arial";

    enum fmttype
    {
      Bold,
      Italic,
      Underline,
      Font
    }
    private fmttype currentfmttype;
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      GetObject go;
      GetResult r;
      while (true)
      {
        List<string> list = new List<string>(3);
        list.Add("Bold");
        list.Add("Italic");
        list.Add("Underlined");
         // Spaces become underscores, so "Times New Roman" is listed as Font_Times_New_Roman.
         string fontname = "Font_"+ currentfacename; fontname = fontname.Replace(' ', '_') ;
          
        list.Add(fontname);
        OptionToggle boldtoggle = new OptionToggle(bold, "no", "yes");

        go= new GetObject();
        go.SetCommandPrompt("Pick annotation");
        int iopt = go.AddOptionList("FormatType", list,(int)currentfmttype);
        go.AddOptionToggle(Localization.LocalizeCommandOptionName("State", 1309), ref boldtoggle);

        r = go.Get();
        if (r != GetResult.Option) break;

        var o = go.Option();
        // Only two options are added, so anything other than the list option here is the State
        // toggle.
        if (iopt == o.Index)
        {
          currentfmttype = (fmttype)o.CurrentListOptionIndex;
          if (currentfmttype==fmttype.Font)
          {
            
            // changing facename
            var gs = new GetString();
            gs.SetCommandPrompt("Font");
            gs.SetCommandPromptDefault(currentfacename);
            var rs = gs.GetLiteralString();
            if (rs == GetResult.String)
              currentfacename = gs.StringResult();
          }
        }
        else
        {
          bold = boldtoggle.CurrentValue;
        }

        
      }

      // Cancel, Nothing or any other non-object result ends the command as a failure.
      if (r != GetResult.Object) return Result.Failure;
      ObjRef obj = go.Object(0);

      var rhobj = obj.Object() as AnnotationObjectBase;
      if (rhobj == null) return Result.Failure;

      var ann = rhobj.Geometry as AnnotationBase;

		  var s = ann.DimensionStyle;
      var richText = ann.RichText;
      switch (currentfmttype)
      {
        case fmttype.Bold:
          ann.SetBold(bold);
          break;
        case fmttype.Italic:
          // Toggle yes passes clearItalic false and setItalic true; no passes the reverse.
          // Underline below uses the same pairing.
          string ritalic = AnnotationBase.FormatRtfString(richText, false, false, !bold, bold, false, false, false, false, "");
          ann.RichText=ritalic;
          break;
        case fmttype.Underline:
          string runderline = AnnotationBase.FormatRtfString(richText, false, false, false, false, !bold, bold, false,false, "");
          ann.RichText = runderline;
          break;
        case fmttype.Font:
          ann.SetFacename(bold, currentfacename);
          break;
      }

      // Writes the changed geometry back to the document object before the redraw shows it.
      rhobj.CommitChanges();
      doc.Views.Redraw();
      return Result.Success;
		}
  }
}
