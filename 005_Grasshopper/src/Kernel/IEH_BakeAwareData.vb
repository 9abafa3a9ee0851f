' Declares data that can bake itself into a Rhino document and reports success as a Boolean.
Imports RMA.Rhino
Imports RMA.OpenNURBS

Imports GH_IO.Serialization

Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Data


Namespace Grasshopper.Kernel

  Public Interface IEH_BakeAwareData

    ''' <summary>
    ''' Because obj_guid and obj_inst are ByRef, the implementer can hand back the object's id and
    ''' instance through them.
    ''' </summary>
    Function BakeGeometry(ByVal doc As MRhinoDoc, ByVal att As IRhinoObjectAttributes, ByRef obj_guid As Guid, ByRef obj_inst As IRhinoObject) As Boolean

  End Interface

End Namespace
