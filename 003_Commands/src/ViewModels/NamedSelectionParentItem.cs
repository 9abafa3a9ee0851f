/*
 * Holds the data behind a named-selection tree grid in Rhino. A tree row carries serializable
 * parent data with the selection's name and its members, grouped into whole objects by object
 * type, sub-objects by component index type, and grips. Each member is a NamedSelectionSubObject
 * keyed by object Guid, plus a grip index or component index when needed.
 */
using Eto.Drawing;
using Eto.Forms;
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.ViewModels
{
    /// <summary>
    /// A tree grid row whose ParentUserData holds the selection contents and whose Bitmap holds an
    /// image for the row.
    /// </summary>
    public class NamedSelectionParentItem : TreeGridItem
    {
        public NamedSelectionParentUserData ParentUserData { get; set; }
        public Bitmap Bitmap { get; set; }

    }

    [Serializable]
    public class NamedSelectionParentUserData
    {
        public string Name { get; set; } = string.Empty;
        public List<NamedSelectionChildItemStandardObject> StandardObjects { get; set; } = new List<NamedSelectionChildItemStandardObject>();
        public List<NamedSelectionChildItemSubObject> SubObjects { get; set; } = new List<NamedSelectionChildItemSubObject>();
        public NamedSelectionChildItemGripObject Grips { get; set; } = new NamedSelectionChildItemGripObject();
        /// <summary>
        /// Starts at 0 until something assigns the row's position.
        /// </summary>
        public int TreeIndex { get; set; } = 0;

        public bool IsDeleted { get; set; } = false;
        public int ItemCount { get; set; } = 0;
    }
    [Serializable]
    public class NamedSelectionChildItemStandardObject
    {
        public string LocalName { get; set; } = string.Empty;
        public ObjectType ObjectType { get; set; }
        /// <summary>
        /// Get-only, so the list object itself is fixed and is filled through Add rather than
        /// replaced.
        /// </summary>
        public List<NamedSelectionSubObject> Objects { get; } = new List<NamedSelectionSubObject>();

    }
    [Serializable]
    public class NamedSelectionChildItemSubObject
    {
        public string LocalName { get; set; } = string.Empty;
        public ComponentIndexType ComponentIndexType { get; set; }

        public List<NamedSelectionSubObject> SubObjectChildren { get; } = new List<NamedSelectionSubObject>();


    }
    [Serializable]
    public class NamedSelectionChildItemGripObject
    {
        public string LocalName { get; set; } = string.Empty;

        /// <summary>
        /// A readonly field, not a property, so the list reference is fixed while its contents can
        /// change.
        /// </summary>
        public readonly List<NamedSelectionSubObject> GripList = new List<NamedSelectionSubObject>();

    }

    [Serializable]
    public class NamedSelectionSubObject
    {
        public ObjectType ObjectType { get; set; }
        public ComponentIndexType ComponentIndexType { get; set; }
        public Guid Id { get; set; }
        public int GripIndex { get; set; }
        public ComponentIndex ComponentIndex { get; set; }

        public bool IsDeleted { get; set; } = false;

        /// <summary>
        /// Leaves every property at its default, so Id is Guid.Empty.
        /// </summary>
        public NamedSelectionSubObject() { }
        public NamedSelectionSubObject(Guid id)
        {
            Id = id;
        }
        /// <summary>
        /// Sets a grip entry and leaves ComponentIndex at its default.
        /// </summary>
        public NamedSelectionSubObject(Guid id, int gripindex)
        {
            Id = id;
            GripIndex = gripindex;
            IsDeleted = false;
        }
        /// <summary>
        /// Sets a component entry and leaves GripIndex at 0, so 0 alone does not mark an entry as a
        /// grip.
        /// </summary>
        public NamedSelectionSubObject(Guid id, ComponentIndex componentIndex)
        {
            Id = id;
            ComponentIndex = componentIndex;
            IsDeleted = false;
        }
    }
}
