Imports System

Imports Rhino
Imports Rhino.Runtime
Imports Rhino.Geometry


Namespace Grasshopper.Kernel.Data
  ''' <summary>
  ''' Represents the combination of a path and an item index. Tree Index
  ''' objects are ordered and immutable and can be used to quickly identify
  ''' branches or items by name.
  ''' </summary>
  Public Structure GH_TreeIndex

#Region " Properties "

    Private _Path As GH_Path
    ''' <summary>
    ''' Gets or sets the path of this tree index.
    ''' </summary>
    Public Property Path() As GH_Path
      Get
        Return _Path
      End Get
      Set(ByVal value As GH_Path)
        _Path = value
      End Set
    End Property

    Private _Item As Integer
    ''' <summary>
    ''' Gets or sets the item index of this tree index.
    ''' </summary>
    Public Property Item() As Integer
      Get
        Return _Item
      End Get
      Set(ByVal value As Integer)
        _Item = value
      End Set
    End Property

#End Region

#Region " Construction "

    ''' <summary>
    ''' Initializes a new Tree Index instance.
    ''' </summary>
    ''' <param name="path">Path portion of this tree index.</param>
    ''' <param name="item">Item portion of this tree index.</param>
    Public Sub New(ByVal path As GH_Path, ByVal item As Integer)
      ' Only this constructor rejects a null path; a default structure value or the Path setter
      ' can still leave Path as Nothing.
      If (path Is Nothing) Then Throw (New ArgumentNullException("path"))
      Me.Path = path
      ' Item is stored as given, with no range check, so negative values are kept.
      Me.Item = item
    End Sub

#End Region

  End Structure

End Namespace
