using Rhino;
using Rhino.Commands;
using Rhino.UI.Forms;
using Rhino.Runtime;
using Rhino.FileIO;
using Rhino.Geometry;
using System;
using System.IO;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(style:Style.Hidden)]
public class TestGeometryErrorReportCommand : Command
{
  public override string EnglishName => "TestGeometryErrorReport";

  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    // File path the document being crashed had opened
    string crashedFilePath = Path.Combine(Path.GetTempPath(), "MyTempFile.3dm");
    // Populate a 3dm file on disk with some objects and grab the path to it.
    string tempFilePath = CreateTemp3dmWithObjects();

    // Test sending a geometry error report
    // File path from when the error is logged to the file path when when the
    // document gets crashed can be different. So only pass the file path in
    // when we log the error to ensure the file that actually gets sent is the one
    // that had the geometry errors.
    NamedParametersEventArgs args = new NamedParametersEventArgs();
    args.Set("Filename", tempFilePath);
    args.Set("Source", "TestGeometryErrorReportCommand");
    // The file path goes in when the error is logged, not when the report is sent. This ensures
    // the report carries the file that actually had the geometry errors.
    GeometryErrorReportDialog.LogGeometryError(this, args);

    // Processes sending the reports to the server
    GeometryErrorReportDialog.ShowAndSendGeometryErrors();
    
    return Result.Success;
  }
  
  /// <summary>
  /// Creates a .3dm file on disk populated with some objects.
  /// </summary>
  /// <returns>
  /// The path of the created 3dm file.
  /// </returns>
  public static string CreateTemp3dmWithObjects()
  {
    File3dm rhinoFile = new File3dm();
    
    // Create a sphere mesh
    Mesh sphereMesh = Mesh.CreateFromSphere(new Sphere(Point3d.Origin, 5.0), 24, 16);
    rhinoFile.Objects.AddMesh(sphereMesh);

    // Create a Brep (Box)
    Plane planeForBox = Plane.WorldXY;
    planeForBox.Origin = new Point3d(25,0,0);
    Box box = new Box(planeForBox, new Interval(-5, 5), new Interval(-5, 5), new Interval(-5, 5));
    Brep boxBrep = box.ToBrep();
    rhinoFile.Objects.AddBrep(boxBrep);

    //Create a NurbsCurve (Circle)
    Plane circlePlane = Plane.WorldXY;
    circlePlane.Origin = new Point3d(50,0,0);
    Circle circle = new Circle(circlePlane, 5.0);
    rhinoFile.Objects.AddCurve(circle.ToNurbsCurve());

    // Create some points
    // For testing, not really crashed or error situation that we would support geometry instead of single points.
    rhinoFile.Objects.AddPoint(new Point3d(75,0,0));
    rhinoFile.Objects.AddPoint(new Point3d(75,10,0));
    rhinoFile.Objects.AddPoint(new Point3d(75,0,10));
    
    // Generate a unique and unused file path to write 3dm file to.
    string workingDir = Path.GetTempPath();
    string filePath;
    // A new GUID name is tried until no existing file has that name.
    do
    {
      filePath = Path.Combine(workingDir, $"rhino_generated_{Guid.NewGuid():N}.3dm");
    } while (File.Exists(filePath));
    
    // Write the 3dm file to disk and return the path if successful, throw if write failed.
    // Use version 8.
    if (!rhinoFile.Write(filePath, 8))
      throw new IOException($"Failed to write .3dm file: {filePath}");
    return filePath;
  }
}
}
