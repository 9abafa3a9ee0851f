/*
 * Supplies one SVG icon per continuity level and a clickable badge, anchored to a 3D point, that
 * shows and changes the continuity of one patch input. The static continuities class maps a
 * PatchContinuity value to one of five SVG strings. These strings serve both a named-parameter
 * callback, which returns the markup under "rc", and GButton. GButton is a UserInterfaceIcon bound
 * to one ObjRefContinuity and a PatchViewModel. It places itself once at a point on the item's
 * geometry and swaps its icon whenever the item's Continuity changes. On a click it writes the
 * next or previous continuity back to the item and, in some cases, to the edge constraints through
 * the view model.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using Eto.Forms;

namespace Commands.Commands.Patch;

/// <summary>
/// GetSvgString and GButton.UpdateSvg both read these strings, so editing one icon changes it in
/// both places.
/// </summary>
static class continuities
{
  public static string continuity_Internal_svg = @"<?xml version=""1.0"" encoding=""UTF-8""?>
<svg enable-background=""new 0 0 48 48"" version=""1.1"" viewBox=""0 0 48 48"" xml:space=""preserve"" xmlns=""http://www.w3.org/2000/svg"">
<style type=""text/css"">
	.st0{fill:#343A40;}
	.st1{fill:#F1F3F5;}
</style>
<path class=""st0"" d=""m24 48c6.9 0 10.7-0.4 13.5-1.2 2.8-0.7 4.7-1.7 6.2-3.2s2.5-3.3 3.2-6.2c0.7-2.7 1.1-6.5 1.1-13.4s-0.4-10.7-1.2-13.5c-0.7-2.8-1.7-4.7-3.2-6.2s-3.3-2.5-6.2-3.2c-2.7-0.7-6.5-1.1-13.4-1.1s-10.7 0.4-13.5 1.2c-2.8 0.7-4.7 1.7-6.2 3.1s-2.5 3.3-3.2 6.2c-0.7 2.8-1.1 6.6-1.1 13.5s0.4 10.7 1.2 13.5 1.7 4.7 3.2 6.2 3.3 2.5 6.2 3.2c2.7 0.7 6.5 1.1 13.4 1.1z""/>

<path class=""st1"" d=""m30.4 36.5h-12.8c-0.3 0-0.5-0.2-0.5-0.5v-2.7c0-0.3 0.2-0.5 0.5-0.5h4.4v-17.6h-4.4c-0.3 0-0.5-0.2-0.5-0.5v-2.7c0-0.3 0.2-0.5 0.5-0.5h12.8c0.3 0 0.5 0.2 0.5 0.5v2.7c0 0.3-0.2 0.5-0.5 0.5h-4.4v17.6h4.4c0.3 0 0.5 0.2 0.5 0.5v2.7c0 0.3-0.2 0.5-0.5 0.5z""/>
</svg>
";

  public static string continuity_G0_svg = @"<?xml version=""1.0"" encoding=""UTF-8""?>
<svg enable-background=""new 0 0 48 48"" version=""1.1"" viewBox=""0 0 48 48"" xml:space=""preserve"" xmlns=""http://www.w3.org/2000/svg"">
<style type=""text/css"">
	.st0{fill:#343A40;}
	.st1{fill:#F1F3F5;}

</style>

<path class=""st0"" d=""m24 48c6.9 0 10.7-0.4 13.5-1.2 2.8-0.7 4.7-1.7 6.2-3.2s2.5-3.3 3.2-6.2c0.7-2.7 1.1-6.5 1.1-13.4s-0.4-10.7-1.2-13.5c-0.7-2.8-1.7-4.7-3.2-6.2s-3.3-2.5-6.2-3.2c-2.7-0.7-6.5-1.1-13.4-1.1s-10.7 0.4-13.5 1.2c-2.8 0.7-4.7 1.7-6.2 3.1s-2.5 3.3-3.2 6.2c-0.7 2.8-1.1 6.6-1.1 13.5s0.4 10.7 1.2 13.5 1.7 4.7 3.2 6.2 3.3 2.5 6.2 3.2c2.7 0.7 6.5 1.1 13.4 1.1z""/>


		<path class=""st1"" d=""m13.8 36.8c-2.3 0-4.2-0.7-5.5-2-1.4-1.3-2.1-3.1-2.1-5.4v-10.8c0-2.3 0.7-4.1 2.1-5.4s3.2-2 5.5-2 4.1 0.7 5.5 2 2.1 3.1 2.1 5.4v0.5h-4v-0.5c0-1.2-0.3-2.2-0.9-2.8s-1.5-0.9-2.6-0.9c-1.2 0-2 0.3-2.7 0.9-0.6 0.6-1 1.5-1 2.8v10.9c0 1.2 0.3 2.2 1 2.8 0.6 0.7 1.5 1 2.7 1s2-0.3 2.6-1c0.6-0.6 0.9-1.6 0.9-2.8v-2.8h-4.9v-3.7h8.8v6.5c0 2.3-0.7 4.1-2.1 5.4-1.3 1.3-3.1 1.9-5.4 1.9z""/>


		<path class=""st1"" d=""m33.4 36.8c-2.3 0-4.2-0.7-5.6-2.1s-2.1-3.2-2.1-5.5v-10.5c0-2.3 0.7-4.1 2.1-5.5s3.3-2.1 5.6-2.1 4.2 0.7 5.6 2.1 2.1 3.2 2.1 5.5v10.5c0 1.5-0.3 2.8-1 4-0.6 1.1-1.6 2-2.7 2.7-1.1 0.6-2.5 0.9-4 0.9zm0-22.1c-1.2 0-2.1 0.4-2.8 1.1-0.7 0.8-1.1 1.7-1.1 2.9v10.5c0 1.2 0.3 2.2 1.1 2.9 0.7 0.7 1.6 1.1 2.8 1.1s2.1-0.4 2.8-1.1c0.7-0.8 1.1-1.7 1.1-2.9v-10.5c0-1.2-0.3-2.2-1.1-2.9-0.7-0.7-1.6-1.1-2.8-1.1z""/>


</svg>
";

  public static string continuity_G1_svg = @"<?xml version=""1.0"" encoding=""UTF-8""?>
<svg enable-background=""new 0 0 48 48"" version=""1.1"" viewBox=""0 0 48 48"" xml:space=""preserve"" xmlns=""http://www.w3.org/2000/svg"">
<style type=""text/css"">
	.st0{fill:#343A40;}
	.st1{fill:#F1F3F5;}
</style>


<path class=""st0"" d=""m24 48c6.9 0 10.7-0.4 13.5-1.2 2.8-0.7 4.7-1.7 6.2-3.2s2.5-3.3 3.2-6.2c0.7-2.7 1.1-6.5 1.1-13.4s-0.4-10.7-1.2-13.5c-0.7-2.8-1.7-4.7-3.2-6.2s-3.3-2.5-6.2-3.2c-2.7-0.7-6.5-1.1-13.4-1.1s-10.7 0.4-13.5 1.2c-2.8 0.7-4.7 1.7-6.2 3.1s-2.5 3.3-3.2 6.2c-0.7 2.8-1.1 6.6-1.1 13.5s0.4 10.7 1.2 13.5 1.7 4.7 3.2 6.2 3.3 2.5 6.2 3.2c2.7 0.7 6.5 1.1 13.4 1.1z""/>


		<path class=""st1"" d=""M41.8,36.5H26v-3.7h6.5V15.6L26,20.4v-4.6l5.8-4.3h4.7v21.3h5.3V36.5z""/>


		<path class=""st1"" d=""m13.8 36.8c-2.3 0-4.2-0.7-5.5-2-1.4-1.3-2.1-3.1-2.1-5.4v-10.8c0-2.3 0.7-4.1 2.1-5.4s3.2-2 5.5-2 4.1 0.7 5.5 2 2.1 3.1 2.1 5.4v0.5h-4v-0.5c0-1.2-0.3-2.2-0.9-2.8s-1.5-0.9-2.6-0.9c-1.2 0-2 0.3-2.7 0.9-0.6 0.6-1 1.5-1 2.8v10.9c0 1.2 0.3 2.2 1 2.8 0.6 0.7 1.5 1 2.7 1s2-0.3 2.6-1c0.6-0.6 0.9-1.6 0.9-2.8v-2.8h-4.9v-3.7h8.8v6.5c0 2.3-0.7 4.1-2.1 5.4-1.3 1.3-3.1 1.9-5.4 1.9z""/>


</svg>
";

  public static string continuity_G2_svg = @"<?xml version=""1.0"" encoding=""utf-8""?>
<svg version=""1.1"" id=""Layer_1"" xmlns=""http://www.w3.org/2000/svg"" xmlns:xlink=""http://www.w3.org/1999/xlink"" x=""0px"" y=""0px""
	 viewBox=""0 0 48 48"" style=""enable-background:new 0 0 48 48;"" xml:space=""preserve"">
<style type=""text/css"">
	.st0{fill:#343A40;}
	.st1{fill:#F1F3F5;}
</style>
<path class=""st0"" d=""M24,48c6.9,0,10.7-0.4,13.5-1.2c2.8-0.7,4.7-1.7,6.2-3.2s2.5-3.3,3.2-6.2C47.6,34.7,48,30.9,48,24
	s-0.4-10.7-1.2-13.5c-0.7-2.8-1.7-4.7-3.2-6.2s-3.3-2.5-6.2-3.2C34.7,0.4,30.9,0,24,0S13.3,0.4,10.5,1.2C7.7,1.9,5.8,2.9,4.3,4.3
	s-2.5,3.3-3.2,6.2C0.4,13.3,0,17.1,0,24s0.4,10.7,1.2,13.5s1.7,4.7,3.2,6.2s3.3,2.5,6.2,3.2C13.3,47.6,17.1,48,24,48z""/>
<path class=""st1"" d=""M31.1,32.8l5.7-5.9c1.5-1.6,2.6-3.1,3.3-4.4s1-2.6,1-3.8c0-2.3-0.7-4.1-2.1-5.5c-1.4-1.3-3.3-2-5.6-2
	s-4.2,0.7-5.6,2c-1.4,1.4-2.2,3.2-2.2,5.5v0.5h4v-0.5c0-1.2,0.3-2.2,1-2.9s1.6-1,2.8-1s2.1,0.3,2.7,1c0.7,0.7,1,1.6,1,2.8
	c0,0.8-0.2,1.7-0.7,2.6s-1.3,2-2.4,3.2l-8.1,8.7v3.4h15.5v-3.7C41.4,32.8,31.1,32.8,31.1,32.8z""/>
<path class=""st1"" d=""M13.8,36.8c-2.3,0-4.2-0.7-5.5-2c-1.4-1.3-2.1-3.1-2.1-5.4V18.6c0-2.3,0.7-4.1,2.1-5.4s3.2-2,5.5-2
	s4.1,0.7,5.5,2s2.1,3.1,2.1,5.4v0.5h-4v-0.5c0-1.2-0.3-2.2-0.9-2.8s-1.5-0.9-2.6-0.9c-1.2,0-2,0.3-2.7,0.9c-0.6,0.6-1,1.5-1,2.8
	v10.9c0,1.2,0.3,2.2,1,2.8c0.6,0.7,1.5,1,2.7,1s2-0.3,2.6-1c0.6-0.6,0.9-1.6,0.9-2.8v-2.8h-3.9V23h7.8v6.5c0,2.3-0.7,4.1-2.1,5.4
	C17.9,36.2,16.1,36.8,13.8,36.8z""/>
</svg>


";

  public static string continuity_none_svg = @"<?xml version=""1.0"" encoding=""UTF-8""?>
<svg enable-background=""new 0 0 48 48"" version=""1.1"" viewBox=""0 0 48 48"" xml:space=""preserve"" xmlns=""http://www.w3.org/2000/svg"">
<style type=""text/css"">
	.st0{fill:#343A40;}
	.st1{fill:#F1F3F5;}
</style>
  <path id=""svg_1"" fill=""#343A40"" d=""m24,48c6.9,0 10.7,-0.4 13.5,-1.2c2.8,-0.7 4.7,-1.7 6.2,-3.2s2.5,-3.3 3.2,-6.2c0.7,-2.7 1.1,-6.5 1.1,-13.4s-0.4,-10.7 -1.2,-13.5c-0.7,-2.8 -1.7,-4.7 -3.2,-6.2s-3.3,-2.5 -6.2,-3.2c-2.7,-0.7 -6.5,-1.1 -13.4,-1.1s-10.7,0.4 -13.5,1.2c-2.8,0.7 -4.7,1.7 -6.2,3.1s-2.5,3.3 -3.2,6.2c-0.7,2.8 -1.1,6.6 -1.1,13.5s0.4,10.7 1.2,13.5s1.7,4.7 3.2,6.2s3.3,2.5 6.2,3.2c2.7,0.7 6.5,1.1 13.4,1.1z"" class=""st0""/>
  <path id=""svg_2"" fill=""#F1F3F5"" d=""m30.4,25.85l-12.8,0c-0.3,0 -0.5,-0.2 -0.5,-0.5l0,-2.7c0,-0.3 0.2,-0.5 0.5,-0.5l12.8,0c0.3,0 0.5,0.2 0.5,0.5l0,2.7c0,0.3 -0.2,0.5 -0.5,0.5z"" class=""st1""/>
</svg>";

  /// <summary>
  /// Reads the int under "continuity", picks the matching icon and stores it under "rc". If the key
  /// is missing or the value matches none of the five cases, "rc" is never set, so the caller must
  /// cope with an absent result.
  /// </summary>
  public static void GetSvgString(object sender, Rhino.Runtime.NamedParametersEventArgs args)
  {
    if (args.TryGetInt("continuity", out int continuity))
    {
      string svg = null;

      switch (continuity)
      {
        case (int)PatchContinuity.None:
          svg = continuity_none_svg;
        break;
        case (int)PatchContinuity.Internal:
          svg = continuity_Internal_svg;
        break;
        case (int)PatchContinuity.G0:
          svg = continuity_G0_svg;
          break;

        case (int)PatchContinuity.G1:
          svg = continuity_G1_svg;
          break;

        case (int)PatchContinuity.G2:
          svg = continuity_G2_svg;
          break;
        
      }


      if (svg != null)
      {
        args.Set("rc", svg);
      }
    }
  }
}

/// <summary>
/// A badge for a single input item that shows its continuity icon and changes that continuity on
/// click.
/// </summary>
class GButton : UserInterfaceIcon, INotifyPropertyChanged
{
  public PatchViewModel ViewModel { get; }

  public ObjRefContinuity Item { get; }

  /// <summary>
  /// Starts with an empty handler so raising the event needs no null check.
  /// </summary>
  public event PropertyChangedEventHandler PropertyChanged = (a, b) => { };

  public GButton(ObjRefContinuity item, PatchViewModel vm, bool @readonly)
  {
    Size = new Size(20, 20);
    HorizontalAlignment = ControlHorizontalAlignment.Center;
    VerticalAlignment = ControlVerticalAlignment.Center;

    ViewModel = vm ?? throw new ArgumentNullException(nameof(vm));
    Item = item ?? throw new ArgumentNullException(nameof(item));
    // Keeps the icon in step with Continuity changes made elsewhere, such as through the view
    // model.
    Item.PropertyChanged += OnItemPropertyChanged;

    UpdateSvg(item.Continuity);

    UpdateTrackPoint();

    this.@readonly = @readonly;
  }

  private void OnItemPropertyChanged(object sender, PropertyChangedEventArgs args)
  {
    // Only Continuity changes swap the icon; all other property changes are ignored.
    if (args.PropertyName.Equals(nameof(ObjRefContinuity.Continuity)))
    {
      UpdateSvg(Item.Continuity);
    }
  }
  /// <summary>
  /// Averages up to 25 vertices picked at random with replacement, so a vertex can count twice. The
  /// average is then snapped onto the mesh with ClosestPoint, because a mean of vertices can lie
  /// off a curved surface. For example, a 10-vertex mesh gets 10 random picks, which need not cover
  /// every vertex.
  /// </summary>
  private Point3d GetAveragedMeshPoint(Mesh m)
  {
    var averageRange = Math.Min(25, m.Vertices.Count);
    var average = new Point3d(0, 0, 0);

    for (int i = 0; i < averageRange; ++i)
    {
      var index = _random.Next(m.Vertices.Count);

      average = average + m.Vertices[index];
    }

    return m.ClosestPoint(average / (double)averageRange);
  }

  /// <summary>
  /// Uses the same sampling as GetAveragedMeshPoint, but returns the cloud point nearest the
  /// average, so the badge sits on an existing point.
  /// </summary>
  private Point3d GetAveragedPointCloudPoint(PointCloud p)
  {
    var averageRange = Math.Min(25, p.Count);
    var average = new Point3d(0, 0, 0);

    for (int i = 0; i < averageRange; ++i)
    {
      var index = _random.Next(p.Count);

      average = average + p[index].Location;
    }

    var avg = average / (double)averageRange;
    var idx = p.ClosestPoint(avg);
    return p[idx].Location;
  }

  /// <summary>
  /// Computes the badge position once; after a point is found, _trackPointSet makes later calls
  /// return at once. A point object uses its location, and meshes and point clouds use a sampled
  /// average. Any other type is read as a curve. If no point results, the flag stays false so a
  /// later call can try again.
  /// </summary>
  public void UpdateTrackPoint()
  {
    if (_trackPointSet)
      return;
    Point3d? point = null;
    if (Item.Type == ObjectType.Point)
    {
      point = Item.ObjRef?.Point()?.Location;
    }
    else if (Item.Type == ObjectType.Mesh)
    {
      var mesh = Item.ObjRef?.Mesh();
      point = GetAveragedMeshPoint(mesh);
    }
    else if (Item.Type == ObjectType.PointSet)
    {
      var cloud = Item.ObjRef?.PointCloud();
      point = GetAveragedPointCloudPoint(cloud);
    }
    else
    {
      var curve = Item.ObjRef?.Curve();
      if (curve is not null)
      {
        var fraction = _random.NextDouble();
        // Maps a uniform draw in 0–1 to a normalized position in 0.25–0.35 or 0.65–0.75, which
        // keeps the badge off the curve ends and its midpoint. For example, a draw of 0.3 gives
        // 0.25 + 0.06 = 0.31, and a draw of 0.9 gives 0.65 + 0.08 = 0.73.
        fraction = fraction < 0.5 ? 0.25 + fraction * 0.2 : 0.65 + (fraction - 0.5) * 0.2;
        var domain = curve.Domain;

        // Converts the 0–1 fraction into the curve's own parameter range; for example, 0.31 on a
        // domain of 10 to 20 gives 13.1.
        var t = domain.ParameterAt(fraction);
        point = curve.PointAt(t);
      }
    }

    if (point.HasValue)
    {
      TrackingPoint = point.Value;
      _trackPointSet = true;
    }
  }

  /// <summary>
  /// One generator is shared by all buttons and used for both vertex sampling and curve placement,
  /// so badge positions vary between runs.
  /// </summary>
  private static Random _random = new Random();
  private bool _trackPointSet = false;

  /// <summary>
  /// Sets the badge icon that matches the given continuity level.
  /// </summary>
  internal void UpdateSvg(PatchContinuity itemContinuity)
  {

    // A value outside the five cases keeps the current icon, but the views are redrawn either way.
    switch (itemContinuity)
    {
      case PatchContinuity.None:
        SetSvg(continuities.continuity_none_svg);
        break;
      case PatchContinuity.Internal:
        SetSvg(continuities.continuity_Internal_svg);
        break;
      case PatchContinuity.G0:
        SetSvg(continuities.continuity_G0_svg);
        break;
      case PatchContinuity.G1:
        SetSvg(continuities.continuity_G1_svg);
        break;
      case PatchContinuity.G2:
        SetSvg(continuities.continuity_G2_svg);
        break;
    }

    RhinoDoc.ActiveDoc.Views.Redraw();
  }

  private bool mouseOver = false;
  private bool mouseDown = false;
  internal readonly bool @readonly;

  /// <summary>
  /// Hover grows the badge from 20×20 to 22×22 and redraws the views so the change shows. mouseOver
  /// also gates clicks in OnMouseUp.
  /// </summary>
  protected override void OnMouseEnter(MouseState args)
  {
    mouseOver = true;

    Size = new Size(22, 22);

    RhinoDoc.ActiveDoc.Views.Redraw();

    base.OnMouseEnter(args);
  }


  /// <summary>
  /// Restores the 20×20 size. Clearing mouseOver cancels a click whose release comes after the
  /// pointer has left.
  /// </summary>
  protected override void OnMouseLeave(MouseState args)
  {
    mouseOver = false;


    Size = new Size(20, 20);

    RhinoDoc.ActiveDoc.Views.Redraw();

    base.OnMouseLeave(args);
  }

  /// <summary>
  /// Records the press so that OnMouseUp acts only when both the press and the release happen on
  /// this badge.
  /// </summary>
  protected override void OnMouseDown(MouseState args)
  {
    mouseDown = true;

    base.OnMouseDown(args);
  }

  /// <summary>
  /// A primary click advances to NextContinuity and an alternate click steps back to
  /// PrevContinuity. Other buttons, read-only badges and releases without a matching press over the
  /// badge fall through to the base handler. The finally block clears mouseDown on every path,
  /// including the early returns.
  /// </summary>
  protected override void OnMouseUp(MouseState args)
  {
    try
    {
      if (@readonly || !mouseOver || !mouseDown)
      {
        base.OnMouseUp(args);
        return;
      }

      if (args.Button != MouseButton.Primary
        && args.Button != MouseButton.Alternate)
      {
        base.OnMouseUp(args);
        return;
      }

      // When the view model is not on its initial selection and the domain is UV, every click
      // applies to the whole chain; otherwise only a Shift-click does.
      var setWholeChain = !ViewModel.InitialSelection && ViewModel.Domain == RhinoVariationalDomain.UV;
      if (!setWholeChain)
      {
        setWholeChain = (Keyboard.Modifiers & Keys.Shift) != Keys.None;
      }

      PatchContinuity cont = args.Button == MouseButton.Primary ? Item.NextContinuity : Item.PrevContinuity;

      // If the item rejects cont, its icon and value stay unchanged, yet cont is still stored
      // below and may still be passed on for the chain.
      var can = Item.CanHaveContinuity(cont);

      if (can)
        UpdateSvg(cont);

      // This property is static, so the chosen value is shared across all PatchViewModel
      // instances.
      PatchViewModel.NextContinuity = cont;
      if (setWholeChain)
      {
        // Passes cont to the view model for BrepEdge constraints, and does so before the item's
        // own Continuity is set.
        ViewModel.SetConstraintsContinuity(ComponentIndexType.BrepEdge, cont);
      }

      if (can)
        Item.Continuity = cont;

      // HACK: to trigger redraw of dialog markers.
      Mouse.Position = new(Mouse.Position.X + 1, Mouse.Position.Y);
      // The two moves cancel out, leaving the pointer where it was.
      Mouse.Position = new(Mouse.Position.X - 1, Mouse.Position.Y);
    }
    finally
    {
      mouseDown = false;
    }
  }
}
