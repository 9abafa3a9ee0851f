Imports System.Drawing

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' A canvas navigation point. Double clicking it moves the view to the next jump object
  ''' with the same nickname.
  ''' </summary>
  Public Class GH_JumpObject
    Inherits GH_DocumentObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Jump", "Jump", "Canvas navigation point. Double click to jump to the next point with the same name.", "Params", "Util"))
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_JumpObjectAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{481C0030-0A14-47F7-B2D5-86F12FE098C3}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Jump_Object_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the jump objects of the document that share the nickname of this one, in document
    ''' order.
    ''' </summary>
    Private Function Chain() As List(Of GH_JumpObject)
      Dim doc As GH_Document = OnPingDocument()
      If doc Is Nothing Then Return New List(Of GH_JumpObject) From {Me}
      Return doc.Objects.OfType(Of GH_JumpObject)().Where(
        Function(j) String.Equals(j.NickName, NickName, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    ''' <summary>
    ''' Gets the next jump object with the same nickname, wrapping around; Nothing if there is no
    ''' other one.
    ''' </summary>
    Public Function NextJump() As GH_JumpObject
      Dim jumps As List(Of GH_JumpObject) = Chain()
      If jumps.Count < 2 Then Return Nothing
      Return jumps((jumps.IndexOf(Me) + 1) Mod jumps.Count)
    End Function

    ''' <summary>
    ''' Gets the previous jump object with the same nickname, wrapping around; Nothing if there is
    ''' no other one.
    ''' </summary>
    Public Function PrevJump() As GH_JumpObject
      Dim jumps As List(Of GH_JumpObject) = Chain()
      If jumps.Count < 2 Then Return Nothing
      Return jumps((jumps.IndexOf(Me) + jumps.Count - 1) Mod jumps.Count)
    End Function
  End Class
End Namespace
