' Describes one group of a panel layout: a name, colour, collapsed flag, rectangle bounds and an
' ordered list of object ids. It reads and writes these through GH_IO keyed values, storing the
' ids as a count followed by indexed "Item" entries. GH_RcpProxy copies, edits and serialises
' these groups, changing the id list in place through Items.
Imports System
Imports System.Collections.Generic

Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel
Public Class GH_RcpGroup
    Implements GH_IO.GH_ISerializable

#Region " Constructors "
    Public Sub New()
    End Sub

    Public Sub New(ByVal group_name As String, ByVal group_colour As Color, ByVal group_collapsed As Boolean, ByVal group_bounds As Rectangle)
        Me.m_name = group_name
        Me.m_colour = group_colour
        Me.m_collapsed = group_collapsed
        Me.m_bounds = group_bounds
    End Sub

    ''' <summary>
    ''' Builds a new list holding the same ids, so later adds or removals on one group don't show in
    ''' the other.
    ''' </summary>
    Public Sub New(ByVal other As GH_RcpGroup)
        Me.New(other.m_name, other.m_colour, other.m_collapsed, other.m_bounds)
        Me.m_items.AddRange(other.m_items)
    End Sub
#End Region

#Region " Members "
    Private m_name As String
    ''' <summary>
    ''' Only the parameterless constructor keeps this default; the four-argument constructor
    ''' overwrites it.
    ''' </summary>
    Private m_colour As Color = Color.LightGray
    Private m_collapsed As Boolean
    Private m_bounds As Rectangle
    Private m_items As New List(Of Guid)
#End Region

#Region " Properties "
    Public Property Name() As String
        Get
            Return Me.m_name
        End Get
        Set(ByVal value As String)
            Me.m_name = value
        End Set
    End Property

    Public Property Colour() As Color
        Get
            Return Me.m_colour
        End Get
        Set(ByVal value As Color)
            Me.m_colour = value
        End Set
    End Property

    Public Property Collapsed() As Boolean
        Get
            Return Me.m_collapsed
        End Get
        Set(ByVal value As Boolean)
            Me.m_collapsed = value
        End Set
    End Property

    Public Property Bounds() As Rectangle
        Get
            Return Me.m_bounds
        End Get
        Set(ByVal value As Rectangle)
            Me.m_bounds = value
        End Set
    End Property

    Public ReadOnly Property ItemCount() As Integer
        Get
            Return Me.m_items.Count
        End Get
    End Property

    ''' <summary>
    ''' Hands out the live list, so callers' RemoveAt and Add calls change this group directly and
    ''' ItemCount follows them.
    ''' </summary>
    Public ReadOnly Property Items() As List(Of Guid)
        Get
            Return Me.m_items
        End Get
    End Property
#End Region

#Region " Serialization "
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        writer.SetString("Name", Me.m_name)
        writer.SetDrawingColor("Colour", Me.m_colour)
        writer.SetBoolean("Collapsed", Me.m_collapsed)
        writer.SetDrawingRectangle("Bounds", Me.m_bounds)

        ' Read depends on this count to know how many indexed "Item" entries to fetch, so it must
        ' be written alongside them.
        writer.SetInt32("ItemCount", Me.m_items.Count)
        For i As Integer = 0 To Me.m_items.Count - 1
            writer.SetGuid("Item", i, Me.m_items(i))
        Next

        Return True
    End Function

    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        Me.m_name = reader.GetString("Name")
        Me.m_colour = reader.GetDrawingColor("Colour")
        Me.m_collapsed = reader.GetBoolean("Collapsed")
        Me.m_bounds = reader.GetDrawingRectangle("Bounds")

        Dim nItems As Integer = reader.GetInt32("ItemCount")
        ' A fresh list is made instead of clearing, so a list obtained earlier from Items keeps
        ' its old ids and no longer tracks this group.
        Me.m_items = New List(Of Guid)
        For i As Integer = 0 To nItems - 1
            Dim id As Guid = reader.GetGuid("Item", i)
            Me.m_items.Add(id)
        Next
        Return True
    End Function
#End Region
End Class
End Namespace
