' Persistent transform parameter that converts incoming data to Rhino Transform values. It
' supplies no prompts and no menu value editors of its own. PreferredCast wraps anything
' GH_Convert.ToTransform accepts and returns Nothing otherwise. Both prompts report cancel, and
' both custom menu items are Nothing.
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a special parameter for manipulating transforms.
  ''' </summary>
  Public Class Param_Transform
    Inherits GH_PersistentParam(Of GH_Transform)

    Protected Overrides Function InstantiateT() As GH_Transform
      Return New GH_Transform()
    End Function

#Region "Casting"

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Transform
      Dim buf As Object = Nothing
      ' Input that converts to a Transform under GH_Conversion.Both is wrapped in a new
      ' GH_Transform.
      If GH_Convert.ToTransform(data, buf, GH_Conversion.Both) Then
        Return New GH_Transform(CType(buf, Rhino.Geometry.Transform))
      End If
      ' Nothing tells the caller that the preferred conversion failed.
      Return Nothing
    End Function

#End Region

#Region "Data"

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Transform) As GH_GetterResult
      ' Transforms cannot be picked in Rhino here, so both prompts report cancel.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Transform)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "UI"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Placed in the primary group and also flagged obscure.
        Return GH_Exposure.primary Or GH_Exposure.obscure
      End Get
    End Property

#End Region

#Region "Icon Display"
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.IconPanel_Transform_Param
      End Get
    End Property
#End Region

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim help = Grasshopper.CentralSettings.HelpServer
      ' Without a help server, or with a browser other than "Grasshopper", the fixed fallback
      ' address is returned. Otherwise the bundled transform page is used.
      If help Is Nothing OrElse Not Grasshopper.CentralSettings.HelpBrowser = "Grasshopper" Then
        Return "http://help.example/labs/explode"
      End If

      Dim page = My.Resources.HelpResources.param_transform
      If (help IsNot Nothing) Then
        Return help.ReplacePageContent(page)
      End If

      Return "http://help.example/labs/explode"

    End Function

#Region "Menu append handlers"

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' Nothing means no single-value editor item is offered for transforms.
      Return Nothing
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Nothing means no multi-value editor item either.
      Return Nothing
    End Function

#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Parsed from a constant literal, so every instance reports the same id.
        Return New Guid("7dd1464d-1f71-48ca-96a4-827ca1da592a")
      End Get
    End Property

  End Class
End Namespace
