// Stand-in for the host's selection filter settings, kept for the session.
namespace Rhino.ApplicationSettings
{
  public static class SelectionFilterSettings
  {
    static bool s_sub_object_select;
    /// <summary>True while picks select sub-objects (faces, edges, vertices); a change tells the listeners of application settings.</summary>
    public static bool SubObjectSelect
    {
      get { return s_sub_object_select; }
      set { if (s_sub_object_select == value) return; s_sub_object_select = value; RhinoApp.OnAppSettingsChanged(); }
    }
  }
}
