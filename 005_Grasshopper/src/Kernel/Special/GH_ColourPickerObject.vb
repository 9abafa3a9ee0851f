' Parameter that outputs one colour as a single item at path {0}. Its GH_ColourPickerAttributes
' set that colour through Colour and expire the solution. The colour is persisted under
' "PickedColour" ahead of the base parameter data.
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  Public Class GH_ColourPickerObject
    Inherits GH_Param(Of GH_Colour)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Colour Picker", "Colour", "Provides a colour picker object", "Params", "Input"))
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ColourPickerAttributes(Me)
    End Sub

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ColourPicker_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' The flags are combined with Or, so both tertiary and dropdown apply.
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{339C0EE1-CF11-444f-8E10-65C9150EA755}")
      End Get
    End Property

    ''' <summary>
    ''' HotPink until the picker or a saved file sets another colour.
    ''' </summary>
    Private m_colour As Color = Color.HotPink

    Public Property Colour As Color
      Get
        Return m_colour
      End Get
      Set(ByVal value As Color)
        m_colour = value
      End Set
    End Property

    Protected Overrides Sub CollectVolatileData_Custom()
      ' Cleared first so each collection yields exactly one item, for example {0}: [HotPink] for a
      ' new object.
      m_data.Clear()
      m_data.Append(New GH_Colour(m_colour), New GH_Path(0))
    End Sub

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetDrawingColor("PickedColour", Colour)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' The colour is read only when the key exists, so a missing entry leaves the current colour
      ' unchanged.
      If reader.ItemExists("PickedColour") Then Colour = reader.GetDrawingColor("PickedColour")
      Return MyBase.Read(reader)
    End Function
  End Class

End Namespace
