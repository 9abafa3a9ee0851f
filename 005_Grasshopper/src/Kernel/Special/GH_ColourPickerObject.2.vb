' A colour parameter that holds one colour in m_value. Data collection always replaces the data
' with that value, and Write/Read persist it under "Colour". The Colour setter updates both
' m_value and the data, raises DataStructure and DataAssignment changes and expires the preview.
' The getter reads the first data item rather than m_value.
Imports Grasshopper.Kernel
Imports System.Drawing
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Defines a colour picker object, it contains just one GH_Colour, which it will display.
  ''' </summary>
  Public Class GH_ColourPickerObject
    Inherits Grasshopper.Kernel.GH_Param(Of Types.GH_Colour)

    ''' <summary>
    ''' The colour re-emitted on every data collection and saved to file.
    ''' </summary>
    Private m_value As Color

#Region " Construction "

    Public Overrides Sub CreateAttributes()
      m_attributes = New Attributes.GH_ColourSwatchAttributes(Me)
    End Sub

#End Region

#Region " Initialisation "

    ''' <summary>
    ''' Create a new object.
    ''' </summary>
    Public Sub New()
      MyBase.New("colour", "C", "Represents a colour fragment.", "Params", "Primitive", Guid.Empty)

    End Sub

#End Region

#Region " Rendering "

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Param_Colour
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.obscure
      End Get
    End Property

#End Region

#Region " IO "

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("0D0FAC83-06C4-4E0E-8C33-424DD6CB8ECD")
      End Get
    End Property

    Public Property Colour() As Color
      Get
        ' Empty data, or a first item that is not a GH_Colour, yields Color.Empty.
        If m_data.IsEmpty Then Return Drawing.Color.Empty
        If TypeOf m_data(0) Is Types.GH_Colour Then Return DirectCast(m_data(0), Types.GH_Colour).Value
        Return Drawing.Color.Empty
      End Get
      Set(ByVal value As Color)
        m_value = value
        Me.m_data.Clear()
        Me.m_data.Append(New Types.GH_Colour(value))
        ' The DataStructure and DataAssignment flags are combined into a single change event.
        Me.OnObjectChanged(GH_ObjectEventType.DataStructure + GH_ObjectEventType.DataAssignment)
        Me.ExpirePreview(True)
      End Set
    End Property

    Protected Overrides Sub CollectVolatileData_Custom()
      'Just the one colour.
      m_data.Clear()
      ' Whatever the data held is replaced by the stored colour, so the output is always that one
      ' colour.
      m_data.Append(New Types.GH_Colour(m_value))
    End Sub

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim rc As Boolean

      rc = MyBase.Write(writer)
      writer.SetColor("Colour", m_value)

      Return rc
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim rc As Boolean
      Dim col As System.Drawing.Color

      ' The base read runs first; the change event fires only when the stored colour differs from
      ' the one already held.
      rc = MyBase.Read(reader)
      col = reader.GetColor("Colour")

      If Not (m_value = col) Then
        m_value = col
        OnObjectChanged(GH_ObjectEventType.DataStructure + GH_ObjectEventType.DataAssignment)
      End If

      Return rc
    End Function

#End Region

  End Class
End Namespace
