/*
 * Hidden command that selects the document objects whose ids are in the clipping-plane properties
 * view model's shared id list. The SelCommand base does the selecting, and this class supplies
 * only the per-object filter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI.ViewModels;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class SelectClippingPlanes : SelCommand

  {
    public override string EnglishName => "TestReselectClippingPlanes";

    private List<Guid> SelectedClippingPlaneIds { get; set; }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      return base.RunCommand(doc, mode);
    }

    protected override bool SelFilter(RhinoObject rhObj)
    {
      // When no list has been published yet, every object is rejected and nothing is selected.
      if (null == ClippingPlaneObjectPropertiesViewModel.SelectedClippingPlaneIds)
      {
        return false;
      }
      return ClippingPlaneObjectPropertiesViewModel.SelectedClippingPlaneIds.Contains(rhObj.Id);
    }

  }



}
