' Extension that finds the Rhino document owning a model component. It returns Nothing unless the
' component is document-controlled or a TextureMapping. A RhinoObject uses its own Document;
' others are looked up by model serial number.
Imports Rhino
Imports Rhino.Render
Imports Rhino.Runtime
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros
	Friend Module ModelComponentExtension
		<System.Runtime.CompilerServices.Extension>
		Public Function Document(component As ModelComponent) As RhinoDoc
			If Not component.IsDocumentControlled AndAlso TypeOf component IsNot TextureMapping Then Return Nothing
			Dim obj = TryCast(component, RhinoObject)
			Return If(obj IsNot Nothing, obj.Document, RhinoDoc.FromRuntimeSerialNumber(component.ModelSerialNumber))
		End Function
	End Module
End Namespace
