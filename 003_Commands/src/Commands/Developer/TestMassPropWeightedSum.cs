/*
 * Asks for two surfaces, one at a time, and computes area mass properties for each. It then
 * combines them three ways: a weighted sum with equal weights, a weighted sum that doubles the
 * second surface, and Sum called directly on the first result. The command returns Success without
 * writing any of these values anywhere.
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
   public class TestMassPropWeightedSum : Command
   {
      public override string EnglishName
      {
         get { return "TestMassPropWeightedSum"; }
      }
      protected override Result RunCommand(RhinoDoc doc, RunMode mode)
      {
         RhinoDoc redDoc = RhinoDoc.ActiveDoc;

         Surface srf1 = null;
         // Repeats until a surface is picked or the user cancels; selecting more than one object
         // ends the command with Cancel.
         while (true)
         {
            GetObject go1 = new GetObject();
            go1.DisablePreSelect();
            go1.SetCommandPrompt("Select 1st surface:");
            go1.GeometryFilter = Rhino.DocObjects.ObjectType.Surface;
            GetResult go_result = go1.Get();
            if (go_result == GetResult.Object)
            {
               if (1 != go1.ObjectCount)
                  return Result.Cancel;
               ObjRef objRef = go1.Object(0);
               if (null != objRef)
               {
                  srf1 = objRef.Surface();
                  break;
               }
            }
            else if (go_result == GetResult.Cancel)
               return Result.Nothing;
         }

         Surface srf2 = null;
         // Same selection loop as for the first surface, with its own GetObject.
         while (true)
         {
            GetObject go2 = new GetObject();
            go2.DisablePreSelect();
            go2.SetCommandPrompt("Select 2nd surface:");
            go2.GeometryFilter = Rhino.DocObjects.ObjectType.Surface;
            GetResult go_result = go2.Get();
            if (go_result == GetResult.Object)
            {
               if (1 != go2.ObjectCount)
                  return Result.Cancel;
               ObjRef objRef = go2.Object(0);
               if (null != objRef)
               {

                  srf2 = objRef.Surface();
                  break;
               }
            }
            else if (go_result == GetResult.Cancel)
               return Result.Nothing;
         }

         // Weights are matched to this array by index, so { 1.0, 2.0 } counts srf2 twice and srf1
         // once.
         AreaMassProperties[] srf_mps = new AreaMassProperties[2];
         srf_mps[0] = AreaMassProperties.Compute(srf1);
         srf_mps[1] = AreaMassProperties.Compute(srf2);

         AreaMassProperties mp1 = AreaMassProperties.WeightedSum(srf_mps, new double[] { 1.0, 1.0 });
         AreaMassProperties mp2 = AreaMassProperties.WeightedSum(srf_mps, new double[] { 1.0, 2.0 });

         // mp3 refers to the same object as srf_mps[0], not a copy. Calling Sum only after both
         // weighted sums keeps them from seeing any change Sum makes to that object.
         AreaMassProperties mp3 = srf_mps[0];
         mp3.Sum(srf_mps[1]);

         return Result.Success;
      }
   }
}
