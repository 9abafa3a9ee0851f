// #! csharp
Rhino.RhinoDoc.ActiveDoc.Objects.AddPoint(1, 2, 3);
