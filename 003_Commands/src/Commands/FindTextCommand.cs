/*
 * Implements the FindText command. It gathers the annotation and hatch objects to search, then
 * hands them to the find/replace dialog, or to its scripted runner when the command is run from a
 * script. Annotations are counted only when they have visible text. When nothing usable is found,
 * the command prints a message and returns Failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Forms;

namespace Commands.Commands
{
  public class FindTextCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("FindText");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var annotationobjs = new List<ObjRef>();
      var res = SelectAnnotation(doc, ref annotationobjs);

      // SelectAnnotation returns Success exactly when it added at least one object, so this branch
      // always carries Failure and the else branch always carries Success.
      if (annotationobjs.Count < 1)
      {
        RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("This file contains no text objects. FindText can not run.\n", 2215));
      }
      else
      {
        // Clears the selection and redraws before the search starts.
        doc?.Objects.UnselectAll();
        doc?.Views.Redraw();
        if (res == Result.Success)
        {
          if (mode == RunMode.Scripted)
          {
            FindReplaceDialog.RunFindReplaceScripted(doc.RuntimeSerialNumber, annotationobjs);
          }
          else
          {
            FindReplaceDialog.ShowFindReplaceDialog(doc.RuntimeSerialNumber, annotationobjs);
          }
        }
      }
      
      return res;
    }


    /// <summary>
    /// Fills annotationobjs and returns Success only if it ends up non-empty; a null doc returns
    /// Failure with the list untouched.
    /// </summary>
    private Result SelectAnnotation(RhinoDoc doc, ref List<ObjRef> annotationobjs)
    {
      var result = Result.Failure;
      if (doc == null)
        return result;

      var go = new GetObject();
      go.GeometryFilter = ObjectType.Annotation | ObjectType.Hatch; ;
      // Preselected objects are accepted, and any of the wrong type are ignored. Post-selection is
      // turned off, so GetMultiple never prompts for new picks.
      go.EnablePreSelect(true, true);
      go.EnablePostSelect(false);
      // With nothing preselected, the result is not Object and the else branch searches the whole
      // document instead.
      var rc = go.GetMultiple(1, 0);
      if (rc == GetResult.Object)
      {
        var count = go.ObjectCount;
        for (var i=0; i< count; i++)
        {
          var objref = go.Object(i);
          var rhobj = objref.Object();
          if (rhobj != null)
          {
            if (rhobj.ObjectType == ObjectType.Annotation)
            {
              // An annotation counts only if its plain text, with fields evaluated, has at least
              // one character. Hatches are always taken.
              if ((objref.Object().Geometry as AnnotationBase)?.PlainTextWithFields.Length > 0)
              {
                annotationobjs.Add(objref);
              }
            }
            else if (rhobj.ObjectType == ObjectType.Hatch)
            {
              annotationobjs.Add(objref);
            }
          }
        }
      }
      else
      {
        // The document-wide search includes locked objects as well as normal ones.
        var settings = new ObjectEnumeratorSettings
        {
          NormalObjects = true,
          LockedObjects = true,
          ObjectTypeFilter = ObjectType.Annotation | ObjectType.Hatch
        };

        var list = new List<RhinoObject>(doc.Objects.GetObjectList(settings));

        foreach (var rhobj in list)
        {
          if (rhobj.ObjectType == ObjectType.Annotation)
          {
            if ((rhobj.Geometry as AnnotationBase)?.PlainTextWithFields.Length > 0)
            {
              var objref = new ObjRef(rhobj);
              annotationobjs.Add(objref);
            }
          }
          else if (rhobj.ObjectType == ObjectType.Hatch)
          {
            var objref = new ObjRef(rhobj);
            annotationobjs.Add(objref);
          }
        }
      }
      if (annotationobjs.Count > 0)
      {
        result = Result.Success;
      }

      return result;
    }
  }
}
