/*
 * Creates a SubD torus. Last-used face counts, radii, diameter modes and the inner-radius flag
 * come from the command settings. GetTorus collects the torus and the counts interactively, the
 * torus is meshed and converted to SubD with mesh vertices interpolated, and the result is added
 * with default document attributes. Settings are written back only after the object was added.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
  public class SubDTorus : Command
  {
    static SubDTorus _instance;
    public SubDTorus()
    {
      _instance = this;
    }

    ///<summary>The only instance of the SubDTorus command.</summary>
    public static SubDTorus Instance => _instance;

    public override string EnglishName => LOC.COMMANDNAME("SubDTorus");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      int vDir = Settings.GetInteger("VerticalFaces", 6);
      int aDir = Settings.GetInteger("AroundFaces", 10);
      bool diameterMode = Settings.GetBool("DiameterMode", false);
      bool diameterMode2 = Settings.GetBool("DiameterMode2", false);
      double defaultRadius = Settings.GetDouble("DefaultRadius", 1.0);
      double defaultRadius2 = Settings.GetDouble("DefaultRadius2", 1.0);
      bool fixInnerCircle = Settings.GetBool("FixInnerRadius", false);
      // Negative stored radii are replaced by 1 before they become defaults for the prompt.
      if (defaultRadius < 0) defaultRadius = 1;
      if (defaultRadius2 < 0) defaultRadius2 = 1;
      GetTorus getTorus = new GetTorus();
      getTorus.InDiameterMode = diameterMode;
      getTorus.DefaultSize = defaultRadius;
      getTorus.InSecondDiameterMode = diameterMode2;
      getTorus.SecondSize = defaultRadius2;
      getTorus.FixInnerRadius = fixInnerCircle;
      // The user cannot go below 3 faces in either direction.
      getTorus.AroundDirectionMinimumCount = 3;
      getTorus.VerticalDirectionMinimumCount = 3;

      Torus torus;
      // vDir and aDir are passed by reference, so they come back as the user's final counts and
      // are both used for the mesh and saved below.
      var rc = getTorus.GetMesh(ref vDir, ref aDir, out torus);
      if (rc != Result.Success)
        return Result.Cancel;

      using (var mesh = Mesh.CreateFromTorus(torus, vDir, aDir))
      {
        var creationOptions = new SubDCreationOptions();
        // Interpolation makes the SubD surface pass through the torus mesh vertices.
        creationOptions.InterpolateMeshVertices = true;
        using (var subd = SubD.CreateFromMesh(mesh, creationOptions))
        {
          var attribs = doc.CreateDefaultAttributes();
          var id = doc.Objects.AddSubD(subd, attribs);
          if (id == System.Guid.Empty)
            return Result.Failure;
        }
      }
      doc.Views.Redraw();

      Settings.SetInteger("VerticalFaces", vDir);
      Settings.SetInteger("AroundFaces", aDir);
      Settings.SetDouble("DefaultRadius", getTorus.DefaultSize);
      Settings.SetDouble("DefaultRadius2", getTorus.SecondSize);
      Settings.SetBool("DiameterMode", getTorus.InDiameterMode);
      Settings.SetBool("DiameterMode2", getTorus.InSecondDiameterMode);
      Settings.SetBool("FixInnerRadius", getTorus.FixInnerRadius);
      return Result.Success;
    }
  }
}
