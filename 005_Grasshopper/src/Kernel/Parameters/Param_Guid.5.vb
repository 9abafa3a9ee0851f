' Defines the persistent parameter that stores object identifiers and lets the user fill it by
' picking Rhino objects. Both prompts configure a Rhino GetObject that ignores preselection and
' refuses empty input. Each picked object's id is turned into a GH_Guid. Any result other than an
' object selection returns cancel.
Option Explicit On
Option Strict On

Imports System.Collections.Generic

Imports Rhino.Geometry

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML

Imports Rhino.Commands

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a Guid object
  ''' </summary>
  Public Class Param_Guid : Inherits GH_PersistentParam(Of GH_Guid)

#Region "Constructors"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Guid", "ID", "包含一组全球唯一标识符", "Params", "Primitive"))
    End Sub
#End Region

#Region "Properties"
    Protected Overrides Function InstantiateT() As GH_Guid
      Return New GH_Guid()
    End Function

    ''' <summary>
    ''' Reuses an existing value by overwriting its Value. A new GH_Guid is created only when none
    ''' was passed in.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Guid) As GH_GetterResult
      Dim go As New Rhino.Input.Custom.GetObject()
      go.SetCommandPrompt("选取欲引用ID之对象")
      ' The False argument stops objects selected before the prompt from being used, so the user
      ' always picks during the prompt.
      go.EnablePreSelect(False, True)
      go.AcceptNothing(False)
      Dim rc As Rhino.Input.GetResult = go.Get()
      If rc = Rhino.Input.GetResult.Object Then
        If value Is Nothing Then
          value = New GH_Guid(go.Object(0).ObjectId)
        Else
          value.Value = go.Object(0).ObjectId
        End If
        Return GH_GetterResult.success
      End If
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Guid)) As GH_GetterResult
      Dim go As New Rhino.Input.Custom.GetObject()
      go.SetCommandPrompt("选取欲引用ID之多个对象")
      go.EnablePreSelect(False, True)
      go.AcceptNothing(False)
      ' Requires at least one object and sets no upper limit, because the maximum is 0.
      Dim rc As Rhino.Input.GetResult = go.GetMultiple(1, 0)
      If rc = Rhino.Input.GetResult.Object Then
        ' An existing list is appended to rather than cleared, so earlier entries stay ahead of
        ' the picked ids.
        If value Is Nothing Then value = New List(Of GH_Guid)()
        For i As Integer = 0 To go.ObjectCount - 1
          value.Add(New GH_Guid(go.Object(i).ObjectId))
        Next
        Return GH_GetterResult.success
      End If
      Return GH_GetterResult.cancel
    End Function
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' The two flags are combined with Or, so both apply at once.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Guid_24x24
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "Guid参数",
        .Description = "表示一组Guid(Globally Unique Identifiers 全球唯一标识符)。Guid参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录.",
        .ContactURI = "https://forum.example/"
      }

      html.AddRemark("Guid参数可以从正确格式化的字符串、引用对象以及其他全部失败对象名称中实例化。若你提供一个不是有效ID格式的字符串，Grasshopper将迭代当前文档，并尝试使用等于给定字符串的名称来查找第一个对象.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function

#End Region

#Region "Internal Methods"

#End Region

    ''' <summary>
    ''' Returns a new Guid parsed from the same constant text on each call, giving every instance
    ''' one shared type identity.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{FAF6E3BB-4C84-4cbf-BD88-6D6A0DB5667A}")
      End Get
    End Property
  End Class
End Namespace
