/*
 * Toggles a properties overlay for one document. The command creates a PropertiesGridDisplay,
 * which adds a PropertiesGrid to the document's view interface and subscribes to application-wide
 * selection and attribute events. Each handler ignores other documents by comparing runtime serial
 * numbers, then marks the grid out of date and redraws; the grid rebuilds itself on its next draw.
 * Close must run to unhook those static events and remove the grid, so the command keeps a single
 * static display and closes it before dropping or replacing it.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// Keeps one PropertiesGrid for a document and hooks the selection events. The
  /// grid is added to the document's ViewUserInterface collection.
  /// </summary>
  internal class PropertiesGridDisplay
  {
    /// <summary>
    /// A serial number rather than a RhinoDoc reference, so a closed document shows up as a null
    /// lookup in Close instead of a stale object.
    /// </summary>
    readonly uint _documentSerialNumber;
    readonly Guid _groupId;
    PropertiesGrid _grid;

    public PropertiesGridDisplay(RhinoDoc doc, Guid groupId)
    {
      _documentSerialNumber = doc.RuntimeSerialNumber;
      _groupId = groupId;
      _grid = new PropertiesGrid(doc);
      // The command passes its own Id as the group id.
      doc.ViewUserInterface.Add(_grid, _groupId);

      // These static events fire for every open document, which is why each handler checks the
      // serial number first.
      RhinoDoc.SelectObjects += OnSelectObjects;
      // Deselecting uses the same handler, because both paths just recompute visibility from the
      // current selection.
      RhinoDoc.DeselectObjects += OnSelectObjects;
      RhinoDoc.DeselectAllObjects += OnDeselectAllObjects;
      RhinoDoc.ModifyObjectAttributes += OnModifyObjectAttributes;
      // Sets the starting state, so the grid stays hidden if nothing is selected yet.
      SelectionChanged(doc);
    }

    public uint DocumentRuntimeSerialNumber => _documentSerialNumber;

    public void Close()
    {
      RhinoDoc.SelectObjects -= OnSelectObjects;
      RhinoDoc.DeselectObjects -= OnSelectObjects;
      RhinoDoc.DeselectAllObjects -= OnDeselectAllObjects;
      RhinoDoc.ModifyObjectAttributes -= OnModifyObjectAttributes;

      // Null when the document has been closed; the grid is then simply dropped.
      RhinoDoc doc = RhinoDoc.FromRuntimeSerialNumber(_documentSerialNumber);
      if (doc is not null && _grid is not null)
      {
        doc.ViewUserInterface.Remove(_grid);
        doc.Views.Redraw();
      }
      // With the grid null, a handler that still runs returns at its first check.
      _grid = null;
    }

    void OnSelectObjects(object sender, Rhino.DocObjects.RhinoObjectSelectionEventArgs e)
    {
      SelectionChanged(e.Document);
    }

    void OnDeselectAllObjects(
      object sender,
      Rhino.DocObjects.RhinoDeselectAllObjectsEventArgs e)
    {
      SelectionChanged(e.Document);
    }

    void OnModifyObjectAttributes(
      object sender,
      Rhino.DocObjects.RhinoModifyObjectAttributesEventArgs e)
    {
      // The grid rebuilds at draw time.
      if (_grid is null || e.Document is null ||
        e.Document.RuntimeSerialNumber != _documentSerialNumber)
      {
        return;
      }
      _grid.ContentsOutOfDate = true;
      e.Document.Views.Redraw();
    }

    void SelectionChanged(RhinoDoc doc)
    {
      if (_grid is null || doc is null ||
        doc.RuntimeSerialNumber != _documentSerialNumber)
      {
        return;
      }

      // Show the grid only while something is selected, and mark it for a
      // rebuild.
      bool anySelected = false;
      // Only whether a first item exists matters, so the loop stops after one element.
      foreach (var obj in doc.Objects.GetSelectedObjects(false, false))
      {
        anySelected = obj is not null;
        break;
      }
      _grid.Visible = anySelected;
      _grid.ContentsOutOfDate = true;
      doc.Views.Redraw();
    }
  }

  /// <summary>
  /// Running this command displays the properties grid, and running it again
  /// removes it.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class TestGridControlCS : Command
  {
    /// <summary>
    /// Static, so it survives between runs of the command; at most one display exists at a time.
    /// </summary>
    static PropertiesGridDisplay _display;

    public override string EnglishName => "TestGridControlCS";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // For example, with the display on document A: running in A turns it off, while running in B
      // closes A's display and falls through to open one for B.
      if (_display is not null)
      {
        bool sameDocument =
          _display.DocumentRuntimeSerialNumber == doc.RuntimeSerialNumber;
        _display.Close();
        _display = null;
        doc.Views.Redraw();
        if (sameDocument)
        {
          RhinoApp.WriteLine("Object property display is off.");
          return Result.Success;
        }
      }

      _display = new PropertiesGridDisplay(doc, Id);
      doc.Views.Redraw();
      RhinoApp.WriteLine(
        "Object property display is on. It shows up in the lower right of the " +
        "active view while objects are selected.");
      return Result.Success;
    }
  }
}
