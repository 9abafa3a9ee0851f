/*
 * Drives the SelCommand selection filters from the named selection stored in SelectionSetItem.
 * Whole objects match by Id, and sub-objects match by the component indices recorded for that Id.
 * SelectionSetItem must be assigned before the filters run.
 */
using System.Linq;
using Commands.ViewModels;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Commands.Commands
{
    [CommandStyle(Style.Hidden | Style.Transparent | Style.DoNotRepeat)]
    public class SelNamedSelection : SelCommand
    {
        public SelNamedSelection()
        {
            Instance = this;
        }

        public NamedSelection SelectionSetItem { get; set; }
        ///<summary>The only instance of the SelNamedSelection command.</summary>
        public static SelNamedSelection Instance
        {
            get; private set;
        }

        public override string EnglishName => "TestSelNamedSelection";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            TestLights = true;
            return Result.Success;
        }

        /// <summary>
        /// Returns true when any standard-object group's ObjectsMap holds this object's Id.
        /// </summary>
        protected override bool SelFilter(RhinoObject rhObj)
        {
            return SelectionSetItem.StandardObjectTypes.Any(so =>  so.ObjectsMap.ContainsKey(rhObj.Id));
        }

        //Gets components you want selected are sub objects. For example: Several faces of a mesh that objects Ids are certain objects.
        protected override bool SelSubObjectFilter(RhinoObject rhObj, System.Collections.Generic.List<ComponentIndex> indicesToSelect)
        {
            // A null object yields no components.
            if (rhObj == null)
                return false;
            
            // For each sub-object group, collects the component indices of children whose Id
            // equals this object's Id, and drops groups with no match. The result is true if the
            // caller's list is nonempty after appending, which includes any entries it already
            // held.
            var subIndicies = SelectionSetItem.SubObjects.Select(so => so.SubObjectChildren.Where(c => c.Id == rhObj.Id).Select(c => c.ComponentIndex).ToList()).Where(sub => sub.Any());
            foreach (var sub in subIndicies)
                indicesToSelect.AddRange(sub);
            return indicesToSelect.Count > 0;
        }
    }
}
