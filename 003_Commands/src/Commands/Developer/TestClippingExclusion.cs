/*
 * Hidden developer command that picks one object and flips its clip participation list between
 * exclusion and inclusion, keeping the same ids.
 */
using System;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class TestClippingExclusion : Command
    {
        public override string EnglishName => nameof(TestClippingExclusion);

        protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
        {
            Result rc;
            ObjRef obj_ref;
            rc = RhinoGet.GetOneObject("pick object", false, ObjectType.AnyObject, out obj_ref);
            if (rc != Result.Success)
                return rc;
            RhinoObject obj = obj_ref.Object();
            ObjectAttributes attrs = obj.Attributes;
            Guid[] ids = attrs.ClipParticipationList(out bool is_exclusion_list);
            // A null or empty list leaves the attributes unchanged, but the object is still
            // committed and the views redrawn.
            if (ids != null && ids.Length > 0)
            {
                is_exclusion_list = !is_exclusion_list;
                attrs.SetClipParticipationList(ids, is_exclusion_list);
            }
            obj.CommitChanges();
            doc.Views.Redraw();
            return Result.Success;
        }
    }
}
