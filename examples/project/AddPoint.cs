// #! csharp
Rhino.Input.RhinoGet.GetPoint("Point", false, out var point);
// Adds the point the user picked to the active document's objects.
Rhino.RhinoDoc.ActiveDoc.Objects.AddPoint(point);
