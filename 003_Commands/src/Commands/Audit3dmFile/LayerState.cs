using System;
using System.Collections.Generic;
using Rhino;
using Rhino.DocObjects;
using Rhino.FileIO;

namespace Commands.Commands.Audit3dmFile;

/// <summary>
/// Walks a layer's parent chain to resolve the effective visibility and lock
/// state of that layer.
///
/// Two overloads cover the open document and an opened .3dm file (File3dm).
/// </summary>
internal static class LayerState
{
  /// <summary>
  /// Resolves visibility and lock for a layer in the open Rhino document.
  /// </summary>
  /// <param name="doc">The Rhino document, or null.</param>
  /// <param name="layerIndex">
  /// Layer index. Negative or out-of-range indices return false/false.
  /// </param>
  public static (bool isHidden, bool isLocked) ResolveLayer(RhinoDoc doc, int layerIndex)
  {
    // A null source or a negative index resolves to neither hidden nor locked. An index past the
    // end does the same when FindIndex returns null.
    if (doc == null || layerIndex < 0)
    {
      return (false, false);
    }

    return WalkParents(doc.Layers.FindIndex(layerIndex), id => doc.Layers.FindId(id));
  }

  /// <summary>
  /// Resolves visibility and lock for a layer in an opened .3dm file.
  /// </summary>
  /// <param name="file">The opened File3dm, or null.</param>
  /// <param name="layerIndex">
  /// Layer index. Negative or out-of-range indices return false/false.
  /// </param>
  public static (bool isHidden, bool isLocked) ResolveLayer(File3dm file, int layerIndex)
  {
    if (file == null || layerIndex < 0)
    {
      return (false, false);
    }

    return WalkParents(file.AllLayers.FindIndex(layerIndex), id => file.AllLayers.FindId(id));
  }

  // Walks the parent chain bubbling up a hidden/locked state.
  // The visited set guards against cycles in corrupt data.
  private static (bool isHidden, bool isLocked) WalkParents(Layer layer, Func<Guid, Layer> findById)
  {
    var isHidden = false;
    var isLocked = false;
    var visited = new HashSet<Guid>();

    // A layer counts as hidden or locked if it, or any parent, is. The visited set stops the loop
    // when a parent chain leads back to a layer already seen.
    while (layer != null && visited.Add(layer.Id))
    {
      if (!layer.IsVisible)
      {
        isHidden = true;
      }

      if (layer.IsLocked)
      {
        isLocked = true;
      }

      // Once both flags are set, no parent can change the result, so the walk stops early.
      if (isHidden && isLocked)
      {
        break;
      }

      var parentId = layer.ParentLayerId;
      if (parentId == Guid.Empty)
      {
        break;
      }

      // A parent id that cannot be found gives null and ends the walk, keeping the flags found so
      // far.
      layer = findById(parentId);
    }

    return (isHidden, isLocked);
  }
}
