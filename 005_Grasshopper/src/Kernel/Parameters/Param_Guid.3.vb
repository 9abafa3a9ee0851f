' Holds Guids taken from Rhino objects the user picks, each picked object giving its object ID.
' Prompt_Singular and Prompt_Plural both run a Rhino GetObject that ignores any existing selection
' and refuses an empty answer. Both return cancel unless an object is picked. The help text is
' built in HtmlHelp_Source.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Rhino.Input

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Guid
    Inherits GH_PersistentParam(Of GH_Guid)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Guid", "ID", "包含一组全球唯一标识符", "Params", "Primitive"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Guid
      Return New GH_Guid()
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Guid) As GH_GetterResult
      Dim gu As New Rhino.Input.Custom.GetObject
      gu.SetCommandPrompt("选取欲引用ID之对象")
      ' Preselection is off, so the user must pick objects during the prompt rather than reuse the
      ' current selection.
      gu.EnablePreSelect(False, True)
      gu.AcceptNothing(False)

      Dim rc As GetResult = gu.Get()
      If rc = GetResult.Object Then
        ' A Nothing value gets a new GH_Guid; otherwise the given instance is updated in place, so
        ' the caller's reference carries the picked ID.
        If value Is Nothing Then
          value = New GH_Guid(gu.Object(0).ObjectId)
        Else
          value.Value = (gu.Object(0).ObjectId)
        End If

        Return GH_GetterResult.success
      End If
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Guid)) As GH_GetterResult
      Dim gu As New Rhino.Input.Custom.GetObject
      gu.SetCommandPrompt("选取欲引用ID之多个对象")
      gu.EnablePreSelect(False, True)
      gu.AcceptNothing(False)

      ' GetMultiple(1, 0) needs at least one object and sets no upper limit on how many may be
      ' picked.
      Dim rc As GetResult = gu.GetMultiple(1, 0)
      If rc = GetResult.Object Then
        ' Picked IDs are appended to a list the caller passes in, not swapped in for its contents;
        ' a fresh list is made only when none is given.
        If value Is Nothing Then value = New List(Of GH_Guid)

        For i As Integer = 0 To gu.ObjectCount - 1
          value.Add(New GH_Guid(gu.Object(i).ObjectId))
        Next

        Return GH_GetterResult.success
      End If
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Guid_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim Help As New GH_HtmlFormatter(Me)
      Help.Title = "Guid参数"
      Help.Description = "表示一组Guid（Globally Unique Identifiers 全球唯一标识符）。Guid参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。"
      Help.ContactURI = "contact@developer.example"
      Help.AddRemark("Guid参数可以从正确格式化的字符串、引用对象以及其他全部失败对象名称中实例化。若你提供一个不是有效ID格式的字符串，Grasshopper将迭代当前文档，并尝试使用等于给定字符串的名称来查找第一个对象。",
                     GH_HtmlFormatterPalette.Black,
                     GH_HtmlFormatterPalette.White)
      Return Help.HtmlFormat()
    End Function

#Region "IO"

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{FAF6E3BB-4C84-4cbf-BD88-6D6A0DB5667A}")
      End Get
    End Property
#End Region

  End Class
End Namespace
