' Two internal contracts. The first lets data internalise itself and report success. The second
' describes an item by name, identity and description, supplies a type icon at a given size, and
' renders the item into an area at a given alpha.
Imports System.Drawing
Imports System.Runtime.CompilerServices

Imports GH_IO
Imports GH_IO.Attributes
Imports GH_IO.Serialization
Imports GH_IO.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper
Imports Grasshopper.Kernel.Types.Transforms
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
#Region "Interfaces"

  Friend Interface IGH_InternaliseAwareData
    Function InternaliseData() As Boolean
  End Interface

  Friend Interface IGH_ItemDescription
    ReadOnly Property Name As String
    ReadOnly Property Identity As String
    ReadOnly Property Description As String

    Function GetTypeIcon(size As Size) As Bitmap
    Function Render(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean
  End Interface

#End Region

End Namespace
