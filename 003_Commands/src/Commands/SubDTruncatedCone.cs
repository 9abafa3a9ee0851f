/*
 * Creates a SubD truncated cone. Last-used face counts, radii, height, cap flag and cap style come
 * from settings. GetTruncatedCone collects the cone interactively and returns a mesh, which is
 * converted to SubD, added to the document and followed by saving the values back. The cylinder
 * constraint is kept only in an instance field, not in settings, and is updated only after a
 * successful add.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
  public class SubDTruncatedCone : Command
  {
    static SubDTruncatedCone _instance;
    CylinderConstraint m_dir = CylinderConstraint.Vertical;
    public SubDTruncatedCone()
    {
      _instance = this;
    }

    ///<summary>The only instance of the SubDTruncatedCone command.</summary>
    public static SubDTruncatedCone Instance => _instance;

    public override string EnglishName => LOC.COMMANDNAME("SubDTruncatedCone");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Default values
      int vertical_count = Settings.GetInteger("VerticalFaces", 8);
      int around_count = Settings.GetInteger("AroundFaces", 8);
      bool diameterMode = Settings.GetBool("DiameterMode", false);
      double defaultRadius = Settings.GetDouble("DefaultRadius", 1.0);
      double defaultRadius2 = Settings.GetDouble("DefaultRadius2", 1.0);
      double defaultHeight = Settings.GetDouble("Height", 1.0);
      bool cap = Settings.GetBool("Cap", true);
      int capCount = Settings.GetInteger("CapStyle", 3);

      // Negative stored radii are replaced by 1 so the prompt starts with a usable default.
      if (defaultRadius < 0) defaultRadius = 1;
      if (defaultRadius2 < 0) defaultRadius2 = 1;

      // At least 1 vertical face and 3 faces around are required.
      var gtc = new GetTruncatedCone { CylinderConstraint = m_dir, InDiameterMode = diameterMode, DefaultSize = defaultRadius, SecondRadius = defaultRadius2, Height = defaultHeight, Cap = cap, VerticalDirectionMinimumCount = 1, AroundDirectionMinimumCount = 3 };

      // Specify points, etc for truncated cone
      Mesh mesh;
      // The counts and the cap style are passed by reference and come back with the user's final
      // choices, which are saved below.
      var rc = gtc.GetMesh(ref vertical_count, ref around_count, ref capCount, out mesh);
      if (rc != Rhino.Commands.Result.Success)
        return Rhino.Commands.Result.Cancel;

      var creationOptions = new SubDCreationOptions();
      // Mesh vertices are interpolated only for an uncapped cone, and a capped cone uses the
      // default conversion.
      creationOptions.InterpolateMeshVertices = !gtc.Cap;
      using (var subd = SubD.CreateFromMesh(mesh, creationOptions))
      { 
        if (Guid.Empty == doc.Objects.AddSubD(subd))
          return Rhino.Commands.Result.Failure;
      }

      doc.Views.Redraw();

      m_dir = gtc.CylinderConstraint;

      Settings.SetInteger("VerticalFaces", vertical_count);
      Settings.SetInteger("AroundFaces", around_count);
      Settings.SetDouble("DefaultRadius", gtc.DefaultSize);
      Settings.SetDouble("DefaultRadius2", gtc.SecondRadius);
      Settings.SetDouble("Height", gtc.Height);
      Settings.SetBool("DiameterMode", gtc.InDiameterMode);
      Settings.SetBool("Cap", gtc.Cap);
      Settings.SetInteger("CapStyle", capCount);

      return Result.Success;
    }
  }
}
