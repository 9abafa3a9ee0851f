// Stand-in for the host's gumball conduit: it keeps the gumball and its transforms; nothing is drawn,
// so nothing is ever picked.
using System;
using Rhino.Geometry;

namespace Rhino.UI.Gumball
{
  public class GumballDisplayConduit : IDisposable
  {
    public GumballDisplayConduit() { }
    public GumballDisplayConduit(DocObjects.ActiveSpace space) { }

    public bool Enabled { get; set; }
    public GumballObject Gumball { get; private set; } = new GumballObject();
    public GumballObject BaseGumball { get; private set; } = new GumballObject();
    public GumballAppearanceSettings Settings { get; private set; } = new GumballAppearanceSettings();
    public GumballPickResult PickResult { get; } = new GumballPickResult();
    public bool InRelocate => false;
    public Transform PreTransform { get; set; } = Transform.Identity;
    public Transform GumballTransform { get; private set; } = Transform.Identity;
    public Transform TotalTransform => GumballTransform * PreTransform;

    public void SetBaseGumball(GumballObject gumball) { SetBaseGumball(gumball, null); }
    public void SetBaseGumball(GumballObject gumball, GumballAppearanceSettings appearanceSettings)
    {
      if (gumball == null) return;
      BaseGumball = new GumballObject { Frame = gumball.Frame };
      Gumball = new GumballObject { Frame = gumball.Frame };
      if (appearanceSettings != null) Settings = appearanceSettings;
      GumballTransform = Transform.Identity;
      PickResult.SetToDefault();
    }
    /// <summary>No gumball is drawn, so no pick hits it.</summary>
    public bool PickGumball(Input.Custom.PickContext pickContext, Input.Custom.GetPoint getPoint) { PickResult.SetToDefault(); return false; }
    /// <summary>Moves the gumball with a drag; without a picked handle there is nothing to move.</summary>
    public bool UpdateGumball(Point3d point, Line worldLine) { return PickResult.Mode != GumballMode.None; }
    public void CheckShiftAndControlKeys() { }
    public void Dispose() { }
  }
}
