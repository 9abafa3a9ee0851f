Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.RemotePanel
  ''' <summary>
  ''' Represents an RcpItem that is derived from a <see cref="IGH_DocumentObject">document object</see>.
  ''' </summary>
  Public MustInherit Class RcpDocumentObjectItem(Of T As IGH_DocumentObject) : Inherits RcpItem

    '''<summary>
    ''' The owner of this <see cref="RcpItem"/>
    '''</summary>
    Private _owner As T

    ''' <summary>
    ''' The id is copied when the item is built, so OwnerInstanceId still works after OnDelete
    ''' clears the owner.
    ''' </summary>
    Private _ownerId As Guid

    ''' <summary>
    ''' Initializes a new instance of the <see cref="RcpDocumentObjectItem(Of T)"/> class.
    ''' </summary>
    ''' <param name="owner">The owner object.</param>
    ''' <exception cref="System.ArgumentNullException"></exception>
    Protected Sub New(owner As T)
      If owner Is Nothing Then Throw New ArgumentNullException("owner")
      _owner = owner
      _ownerId = owner.InstanceGuid
    End Sub

    ''' <summary>
    ''' This returns Nothing once OnDelete has run.
    ''' </summary>
    Public ReadOnly Property Owner() As T
      Get
        Return _owner
      End Get
    End Property

    ''' <summary>
    ''' This cannot be overridden, so it always reports the id taken from the owner at construction.
    ''' </summary>
    Public NotOverridable Overrides ReadOnly Property OwnerInstanceId() As Guid
      Get
        Return _ownerId
      End Get
    End Property

#Region "Events"

    Public Overrides Sub OnDelete()
      _owner = Nothing
    End Sub

#End Region

    Protected ReadOnly Property ClientBounds() As Rectangle
      Get
        Dim r As Rectangle = Bounds
        ' The rectangle shrinks on every side and then grows by one. Example: if UiAdjust returns
        ' -2, a 100×20 bound becomes 96×16 and then 97×17.
        r.Inflate(Global_Proc.UiAdjust(-2), Global_Proc.UiAdjust(-2))
        r.Width += 1
        r.Height += 1
        Return r
      End Get
    End Property
    Protected ReadOnly Property TextBounds() As Rectangle
      Get
        Dim r As Rectangle = Bounds
        ' There is a 10-unit left indent and the width is cut by 12, which leaves a 2-unit right
        ' margin. The top moves down by 1.
        r.Y += Global_Proc.UiAdjust(1)
        r.X += Global_Proc.UiAdjust(10)
        r.Height -= Global_Proc.UiAdjust(1)
        r.Width -= Global_Proc.UiAdjust(12)
        Return r
      End Get
    End Property

  End Class
End Namespace
