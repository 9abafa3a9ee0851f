// Stand-in for the host's group table: groups are numbered and objects join them through their attributes.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.DocObjects.Tables
{
  public sealed class GroupTable : CommonComponentTable<Group>
  {
    internal GroupTable(RhinoDoc doc) : base(doc) { }

    public override ModelComponentType ComponentType => ModelComponentType.Group;
    internal override void OnChanged(int kind, int index, Group oldState, Group newState)
    {
      Document?.RaiseGroupTableEvent(new GroupTableEventArgs(Document, (GroupTableEventType)kind, index, oldState, newState));
    }
    public int Add() { return Add((string)null); }
    public int Add(string groupName)
    {
      var g = new Group { Name = string.IsNullOrEmpty(groupName) ? GetUnusedGroupName() : groupName };
      return AddComponent(g);
    }
    public int Add(IEnumerable<Guid> objectIds) { return Add(null, objectIds); }
    public int Add(string groupName, IEnumerable<Guid> objectIds)
    {
      int index = Add(groupName);
      if (index >= 0 && objectIds != null) AddToGroup(index, objectIds);
      return index;
    }
    public bool AddToGroup(int groupIndex, Guid objectId) { return AddToGroup(groupIndex, new[] { objectId }); }
    public bool AddToGroup(int groupIndex, IEnumerable<Guid> objectIds)
    {
      if (FindIndex(groupIndex) == null || Document == null) return false;
      bool any = false;
      foreach (var id in objectIds)
      {
        var obj = Document.Objects.FindId(id);
        if (obj == null) continue;
        var attributes = obj.Attributes;
        attributes.AddToGroup(groupIndex);
        any |= Document.Objects.ModifyAttributes(obj, attributes, true);
      }
      return any;
    }
    public RhinoObject[] GroupMembers(int groupIndex)
    {
      if (Document == null) return new RhinoObject[0];
      return Document.Objects.Where(o => o.Attributes != null && o.Attributes.GetGroupList()?.Contains(groupIndex) == true).ToArray();
    }
    public int GroupObjectCount(int groupIndex) { return GroupMembers(groupIndex).Length; }
    public string GetUnusedGroupName()
    {
      for (int i = 1; ; i++) { var n = "Group" + (i < 10 ? "0" : "") + i; if (FindName(n) == null) return n; }
    }
  }
}
