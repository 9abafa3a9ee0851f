/*
 * Lets the user select one clipping plane and gives it the next built-in dimension style in a
 * cycle of twelve, printing the style id before and after. The plane object is committed and then
 * replaced in the document, and the views are redrawn.
 */
using System;

using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;
using System.Linq;

namespace Commands.Commands.Developer
{
   [CommandStyle(Style.Hidden)]
   public class TestClippingPlaneDimStyle : Command
   {
      public override string EnglishName
      {
         get { return "TestClippingPlanbeDimStyle"; }
      }

      #region Fields
      /// <summary>
      /// Being static, the index carries over between runs of the command, so each run moves the
      /// same plane or another one step further through the cycle.
      /// </summary>
      static int dimStyleIndex = 0;
      #endregion

      protected override Result RunCommand(RhinoDoc doc, RunMode mode)
      {
         RhinoDoc redDoc = RhinoDoc.ActiveDoc;

         ClippingPlaneObject clippingPlaneObject = null;
         var objRef = default(ObjRef);

         // A pick that is not a clipping plane object makes the prompt appear again. Only Cancel
         // leaves without a change, and selecting more than one object returns Cancel.
         while (true)
         {
            GetObject go1 = new GetObject();
            go1.DisablePreSelect();
            go1.EnablePreSelect(true, true);
            go1.SetCommandPrompt("Select clipping plane:");
            go1.GeometryFilter = Rhino.DocObjects.ObjectType.ClipPlane;
            GetResult go_result = go1.Get();
            if (go_result == GetResult.Object)
            {
               if (1 != go1.ObjectCount)
                  return Result.Cancel;
               objRef = go1.Objects().FirstOrDefault();
               clippingPlaneObject = objRef?.Object() as ClippingPlaneObject;
               if (null != clippingPlaneObject)
                  break;
            }
            else if (go_result == GetResult.Cancel)
               return Result.Nothing;
         }

         if (null != clippingPlaneObject)
         {
            var oldDimensionStyleId = clippingPlaneObject.ClippingPlaneGeometry.DimensionStyleId;

            RhinoApp.WriteLine("The current dimstyle id is {0}", clippingPlaneObject.ClippingPlaneGeometry.DimensionStyleId);

            // The index advances before use, so the first run picks index 1. From 11 it wraps,
            // since (11 + 1) % 12 = 0.
            dimStyleIndex = (dimStyleIndex + 1) % 12;
            // We'll assign a new dimstyle id (and hence, appearance) to this clipping plane
            clippingPlaneObject.ClippingPlaneGeometry.DimensionStyleId = doc.DimStyles.BuiltInStyles[dimStyleIndex].Id;

            // Commit this change
            clippingPlaneObject.CommitChanges();

            // And don't forget to stick it back in the doc
            doc.Objects.Replace(objRef, clippingPlaneObject);

            RhinoApp.WriteLine("The new dimstyle id is {0} (index {1})", clippingPlaneObject.ClippingPlaneGeometry.DimensionStyleId, dimStyleIndex);

            doc.Views.Redraw();
         }

         return Result.Success;
      }
   }
}
