using System;
using System.Collections.Generic;
using System.Drawing;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// A grid that shows properties of the selected objects. It lives in the
  /// document's ViewUserInterface collection and is bound to the active view.
  /// </summary>
  internal class PropertiesGrid : UserInterfaceGrid
  {
    /// <summary>
    /// The document is looked up by serial number on each use, so a closed document yields null
    /// instead of a dangling reference.
    /// </summary>
    readonly uint _documentSerialNumber;

    public bool ContentsOutOfDate { get; set; } = true;

    public PropertiesGrid(RhinoDoc doc)
      : base(2)
    {
      _documentSerialNumber = doc.RuntimeSerialNumber;

      // A zero size lets the grid take its size from its auto width columns and its rows.
      Size = new SizeF(0, 0);
      Location = new PointF(6, 6);

      HorizontalAlignment = ControlHorizontalAlignment.Right;
      VerticalAlignment = ControlVerticalAlignment.Bottom;
      BoundToActiveView = true;

      RowSpacing = 3;
      CornerRadius = 6;
      BorderThickness = 1;
      BackgroundColor = Color.FromArgb(100, 240, 240, 240);
      BorderColor = Color.FromArgb(120, 0, 0, 0);

      // The background does not take mouse clicks; only the children do.
      BackgroundClaimsMouse = false;

      SetPadding(6);
      SetColumnAutoWidth(0);
      SetColumnAutoWidth(1);
      // Row 0 is the heading, so the separator falls between the heading and the property rows.
      EnableRowSeparatorBelowRow(0, extend: true);
    }

    protected override void OnDraw(DrawEventArgs args)
    {
      if (ContentsOutOfDate)
      {
        // Rebuilding happens at draw time, so several selection or attribute events before one
        // redraw cost a single rebuild.
        Rebuild();
      }
      base.OnDraw(args);
    }

    RhinoDoc Document => RhinoDoc.FromRuntimeSerialNumber(_documentSerialNumber);

    UserInterfaceLabel AddDescription(string text)
    {
      var label = AddLabel(text);
      label.TextHorizontalAlignment = ControlHorizontalAlignment.Right;
      return label;
    }

    UserInterfaceLabel AddValue(string text)
    {
      var label = AddLabel(text);
      label.TextHorizontalAlignment = ControlHorizontalAlignment.Left;
      return label;
    }

    /// <summary>
    /// Remove each child from the document as well as from this grid.
    /// </summary>
    void ClearContents(RhinoDoc doc)
    {
      // The children are copied out first because RemoveAllChildren empties the list that Child(i)
      // reads.
      var controls = new List<UserInterfaceControl>();
      for (int i = 0; i < ChildCount; i++)
      {
        UserInterfaceControl child = Child(i);
        if (child is not null)
        {
          controls.Add(child);
        }
      }
      RemoveAllChildren();
      foreach (var control in controls)
      {
        // Each child is also removed from the document's collection, so no stale control outlives
        // a rebuild.
        doc.ViewUserInterface.Remove(control);
      }
    }

    /// <summary>
    /// True when a child of this grid has the keyboard focus. A rebuild while a
    /// child is being edited would destroy that child mid edit.
    /// </summary>
    bool AChildHasKeyboardFocus()
    {
      for (int i = 0; i < ChildCount; i++)
      {
        UserInterfaceControl child = Child(i);
        if (child is not null && child.HasKeyboardFocus)
        {
          return true;
        }
      }
      return false;
    }

    void Rebuild()
    {
      // Deferred. ContentsOutOfDate stays set, so a later redraw rebuilds once
      // the edit is over.
      if (AChildHasKeyboardFocus())
      {
        return;
      }
      // Cleared before the null check, so a document that is gone does not trigger a rebuild on
      // every draw.
      ContentsOutOfDate = false;

      RhinoDoc doc = Document;
      if (doc is null)
      {
        return;
      }

      ClearContents(doc);

      var selected = new List<RhinoObject>(doc.Objects.GetSelectedObjects(false, false));
      if (selected.Count == 0)
      {
        // With nothing selected the grid stays empty; its visibility is handled by the selection
        // handler.
        return;
      }

      RhinoObject first = selected[0];
      string heading;
      if (selected.Count == 1)
      {
        heading = first.ShortDescription(false);
      }
      else
      {
        // Example: three curves give "3" plus the plural description of the first; a curve with a
        // mesh gives "2 objects".
        heading = selected.TrueForAll(o => o.ObjectType == first.ObjectType)
          ? $"{selected.Count} {first.ShortDescription(true)}"
          : $"{selected.Count} objects";
      }
      var headingLabel = AddHeading(heading);
      headingLabel.TextHorizontalAlignment = ControlHorizontalAlignment.Left;

      // Layers are compared by name, not by index, so two layers with the same name read as one.
      string layerName = doc.Layers[first.Attributes.LayerIndex].Name;
      bool sameLayer = selected.TrueForAll(
        o => doc.Layers[o.Attributes.LayerIndex].Name == layerName);
      AddDescription("Layer");
      AddValue(sameLayer ? layerName : "Varies");

      // Name. The editor is only offered for a single object, so several selected
      // objects show the common name as plain text.
      AddDescription("Name");
      if (selected.Count == 1)
      {
        var nameBox = new PropertiesNameTextBox(
          _documentSerialNumber, first.Id, first.Attributes.Name);
        AddChild(nameBox);
      }
      else
      {
        // A null name and an empty name count as equal, and both show as "(none)".
        string name = first.Attributes.Name ?? string.Empty;
        bool sameName = selected.TrueForAll(
          o => (o.Attributes.Name ?? string.Empty) == name);
        AddValue(sameName ? (string.IsNullOrEmpty(name) ? "(none)" : name) : "Varies");
      }

      // Color by layer: checked when all take their color from the layer,
      // unchecked when none do, indeterminate for a mix.
      int colorByLayerCount = selected.FindAll(
        o => o.Attributes.ColorSource == ObjectColorSource.ColorFromLayer).Count;
      AddDescription("Color by layer");
      // The box needs no objects of its own, since on click it acts on the current selection.
      var byLayerBox = new PropertiesByLayerCheckBox();
      if (colorByLayerCount == selected.Count)
      {
        byLayerBox.CheckState = UserInterfaceCheckState.Checked;
      }
      else if (colorByLayerCount == 0)
      {
        byLayerBox.CheckState = UserInterfaceCheckState.Unchecked;
      }
      else
      {
        byLayerBox.CheckState = UserInterfaceCheckState.Indeterminate;
      }
      AddChild(byLayerBox);
    }
  }

  /// <summary>
  /// The name field of the properties grid. Committing the text renames the
  /// object in an undoable step.
  /// </summary>
  internal class PropertiesNameTextBox : UserInterfaceTextBox
  {
    readonly uint _documentSerialNumber;
    readonly Guid _objectId;

    public PropertiesNameTextBox(uint documentSerialNumber, Guid objectId, string name)
      : base(name ?? string.Empty)
    {
      _documentSerialNumber = documentSerialNumber;
      _objectId = objectId;
      PlaceholderText = "unnamed";
    }

    protected override void OnTextCommitted()
    {
      base.OnTextCommitted();

      RhinoDoc doc = RhinoDoc.FromRuntimeSerialNumber(_documentSerialNumber);
      if (doc is null)
      {
        return;
      }
      RhinoObject obj = doc.Objects.FindId(_objectId);
      if (obj is null)
      {
        return;
      }

      // Trimmed text that matches the current name is skipped, so committing unchanged text adds
      // no undo step.
      string name = (Text ?? string.Empty).Trim();
      if (name == (obj.Attributes.Name ?? string.Empty))
      {
        return;
      }

      // The undo record wraps only the attribute change, so one undo restores the previous name.
      uint record = doc.BeginUndoRecord("Name object");
      // Attributes are changed on a copy and handed back through ModifyAttributes, so the document
      // records the change.
      var atts = obj.Attributes.Duplicate();
      atts.Name = name;
      // This change raises ModifyObjectAttributes, which marks the grid out of date and rebuilds
      // it with the new name.
      doc.Objects.ModifyAttributes(obj, atts, quiet: false);
      doc.EndUndoRecord(record);
      doc.Views.Redraw();
    }
  }

  /// <summary>
  /// The color by layer check box of the properties grid. Checked sets each
  /// selected object to take its color from its layer, otherwise each is set to
  /// an object color.
  /// </summary>
  internal class PropertiesByLayerCheckBox : UserInterfaceCheckBox
  {
    protected override void OnMouseClick(MouseState mouse)
    {
      base.OnMouseClick(mouse);
      // The click has already toggled CheckState by the time RunCommand reads it in OnRunCommand.
      RunCommand(mouse);
    }

    protected override Result OnRunCommand(RhinoDoc doc, RunMode mode, MouseState mouse)
    {
      if (doc is null)
      {
        return Result.Nothing;
      }

      // Indeterminate counts as not checked, so it sets every object to an object color.
      bool colorByLayer = CheckState == UserInterfaceCheckState.Checked;
      var selected = new List<RhinoObject>(doc.Objects.GetSelectedObjects(false, false));
      if (selected.Count == 0)
      {
        return Result.Nothing;
      }

      foreach (var obj in selected)
      {
        var atts = obj.Attributes.Duplicate();
        atts.ColorSource = colorByLayer
          ? ObjectColorSource.ColorFromLayer
          : ObjectColorSource.ColorFromObject;
        // Each object raises its own attribute event, and all of them lead to a single rebuild at
        // the next draw.
        doc.Objects.ModifyAttributes(obj, atts, quiet: false);
      }

      doc.Views.Redraw();
      return Result.Success;
    }
  }
}
