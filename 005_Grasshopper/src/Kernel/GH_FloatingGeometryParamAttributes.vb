Imports System.Drawing.Drawing2D
Imports System.Drawing

Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI


Imports Rhino.Geometry
Imports Rhino.UI
Imports System.Windows.Forms

Namespace Grasshopper.Kernel


  ''' <summary>
  ''' Base class for floating parameter graphics. This class introduces
  ''' support for editing of the gizmos that are attached to the items
  ''' in the parameter.
  ''' </summary>
  Friend MustInherit Class GH_FloatingGeometryParamAttributes(Of T As {Class, IGH_GeometricGoo})
    Inherits GH_FloatingParamAttributes
    Implements IGH_GumballAwareAttributes

#Region "Constructor"
    Public Sub New(owner As IGH_Param)
      MyBase.New(owner)
    End Sub
#End Region

#Region "IGH_GumballAwareAttributes"
    ''' <summary>
    ''' One gumball item per attributes instance, which matches GumballCount always being 1.
    ''' </summary>
    Private BaseGumballItem As New ItemGumball
    Public Overrides Property Selected() As Boolean
      Get
        Return MyBase.Selected
      End Get

      Set(ByVal value As Boolean)
        ' Acts only on a real change; gumball visibility follows selection.
        If Not Selected = value Then
          BaseGumballItem.Show = value
          MyBase.Selected = value
        End If
      End Set
    End Property

    Public ReadOnly Property GumballCount() As Integer Implements IGH_GumballAwareAttributes.GumballCount
      Get
        Return 1
      End Get
    End Property

    Public Sub HideAllGumballs() Implements IGH_GumballAwareAttributes.HideAllGumballs
      ShowGumballs(False)
    End Sub

    Public Sub ShowAllGumballs() Implements IGH_GumballAwareAttributes.ShowAllGumballs
      ShowGumballs(True)
    End Sub

    Public Sub ShowGumballs(ByVal show As Boolean) Implements IGH_GumballAwareAttributes.ShowGumballs
      ' Writes m_selected directly, without going through the Selected setter, so selection and
      ' gumball visibility change together without the base setter running.
      m_selected = show
      BaseGumballItem.Show = show
    End Sub

#End Region

#Region "Gumball Items"
    ''' <summary>
    ''' The gumball items of these attributes; derived attributes yield their own.
    ''' </summary>
    Protected Overridable Function GetGumballItems() As IEnumerable(Of ItemGumball)
      Return New ItemGumball() {BaseGumballItem}
    End Function
#End Region

#Region "Gumball Item"
    ''' <summary>
    ''' Every mouse handler returns True; nothing is declined.
    ''' </summary>
    Protected Class ItemGumball

      Protected Friend Show As Boolean

      ''' <summary>
      ''' The appearance the gumball of the next item gets; each kind of item sets it once.
      ''' </summary>
      Protected Shared Settings As Rhino.UI.Gumball.GumballAppearanceSettings

      Private ReadOnly m_value As T
      Private ReadOnly m_conduit As Rhino.UI.Gumball.GumballDisplayConduit

      ''' <summary>
      ''' A gumball for one item, shown by a display conduit set up from the gumball.
      ''' </summary>
      ''' <summary>
      ''' A gumball that edits no item of its own.
      ''' </summary>
      Friend Sub New()
        m_conduit = New Rhino.UI.Gumball.GumballDisplayConduit()
      End Sub

      Public Sub New(value As T, gumball As Rhino.UI.Gumball.GumballObject, appearance As Rhino.UI.Gumball.GumballAppearanceSettings)
        m_value = value
        m_conduit = New Rhino.UI.Gumball.GumballDisplayConduit()
        m_conduit.SetBaseGumball(gumball, appearance)
        m_conduit.Enabled = True
      End Sub

      ''' <summary>
      ''' Gets the item the gumball edits.
      ''' </summary>
      Protected ReadOnly Property Value As T
        Get
          Return m_value
        End Get
      End Property

      ''' <summary>
      ''' Gets the conduit that shows the gumball.
      ''' </summary>
      Protected ReadOnly Property Conduit As Rhino.UI.Gumball.GumballDisplayConduit
        Get
          Return m_conduit
        End Get
      End Property

      Public Overridable Function OnMouseDown(e As MouseCallbackEventArgs) As Boolean
        Return True
      End Function

      Public Overridable Function OnMouseMove(e As MouseCallbackEventArgs) As Boolean
        Return True
      End Function

      Public Overridable Function OnMouseUp(e As MouseCallbackEventArgs) As Boolean
        Return True
      End Function

    End Class
#Region "Mouse Handler"

    ''' <summary>
    ''' Subclass UI to catch mouse messages
    ''' </summary>
    Private Class MouseHandler
      Inherits MouseCallback
      ''' <summary>
      ''' Each override only forwards to the base.
      ''' </summary>
      Protected Overrides Sub OnMouseDown(e As MouseCallbackEventArgs)
        MyBase.OnMouseDown(e)
      End Sub

      Protected Overrides Sub OnMouseMove(e As MouseCallbackEventArgs)
        MyBase.OnMouseMove(e)
      End Sub

      Protected Overrides Sub OnMouseUp(e As MouseCallbackEventArgs)
        MyBase.OnMouseUp(e)
      End Sub
    End Class

#End Region
#End Region

  End Class

End Namespace
