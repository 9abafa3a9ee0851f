' Defines an input parameter whose single output value is one colour held in a private field,
' HotPink by default. CreateAttributes gives it GH_ColourPickerAttributes, whose picker sets
' Colour and then expires the solution. Each solution then republishes that colour through
' CollectVolatileData_Custom. The colour is saved under "PickedColour" alongside the base
' parameter data.
Imports System
Imports System.Linq
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Special

  Public Class GH_ColourPickerObject
    Inherits GH_Param(Of Types.GH_Colour)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("色彩选择器", "Colour", "提供一个色彩选择器对象", "Params", "Input"))
      m_colour = Color.HotPink
    End Sub

#Region " Picker and Colour "

    Public Overrides Sub CreateAttributes()
      ' These attributes drive the picker UI and write back into Colour.
      m_attributes = New GH_ColourPickerAttributes(Me)
    End Sub

    Private m_colour As Color

#End Region

#Region " GH_Goo Ancestors "

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ColourPicker_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{339C0EE1-CF11-444f-8E10-65C9150EA755}")
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Setting the value does not expire the solution by itself. The picker attributes call
    ''' ExpireSolution after assigning it.
    ''' </summary>
    Public Property Colour() As Color
      Get
        Return m_colour
      End Get
      Set(ByVal value As Color)
        m_colour = value
      End Set
    End Property

#Region " Data Collection "

    Protected Overrides Sub CollectVolatileData_Custom()
      ' Clearing first means the output always holds exactly one item, on path {0}.
      m_data.Clear()
      m_data.Append(New GH_Colour(m_colour), New GH_Path(0))
    End Sub

#End Region

#Region " Serialisation "

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDrawingColor("PickedColour", Colour)

      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Files without this item keep the current colour: HotPink for a new object.
      If reader.ItemExists("PickedColour") Then
        Colour = reader.GetDrawingColor("PickedColour")
      End If
      Return MyBase.Read(reader)
    End Function

#End Region

  End Class

End Namespace
