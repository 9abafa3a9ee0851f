' Receiver parameter that gathers data from its sources through a custom collection step and keeps
' two display settings: a wire appearance and a tag switch. CollectVolatileData_FromSources clears
' the current tree, lets CollectVolatileData_Custom fill the accumulation buffer, and then
' transfers that buffer into the volatile data. Changing DrawTag expires the solution and redraws.
' Write and Read persist both settings under named keys, and Read keeps the field defaults when a
' key is absent. AppendMenuItems builds the context menu from shared menu helpers plus an optional
' Simplify Geometry entry.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Undo.Actions
Imports System.Drawing.Text
Imports System.Linq
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  Public Class GH_Receiver
    Inherits GH_Param(Of IGH_Goo)

#Region "Enums"

    ''' <summary>
    ''' The numeric values matter because Write stores this enum as an Int32 and Read casts the
    ''' stored integer straight back.
    ''' </summary>
    Public Enum GH_WireAppearance
      Normal = 0
      Send = 1
      Receive = 2
    End Enum
#End Region

#Region "Values"

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ReceiverAttributes(Me)
    End Sub

    Protected Overrides Function InstantiateT() As IGH_Goo
      Return Nothing
    End Function

    ''' <summary>
    ''' Collect sources for time slices, then reduce across sources, finally reduce actual branches.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()
      ' When collection is switched off the method returns before clearing, so the data from the
      ' last collection stays in place.
      If Not m_collect_volatile_data Then Return

      ' Clearing first keeps data from an earlier solution from mixing with what the sources
      ' supply now.
      m_data.ClearData()

      'Let all data-sources add their data to the accumulation buffer.
      'We call our complicated method that takes sources, branch reduction
      'polynomial shapes and reduction level override into account.
      CollectVolatileData_Custom()

      'This writes the collected data to the target data tree.
      'We use a special method that supports simplification settings.
      TransferDataBetweenStructures(m_data_accumulation, m_data)
    End Sub

    ''' <summary>
    ''' Normal is the value a receiver keeps when it is read from an archive without a
    ''' WireAppearance entry.
    ''' </summary>
    Private m_wire_appearance As GH_WireAppearance = GH_WireAppearance.Normal

    ''' <summary>
    ''' Access property to wire appearance.
    ''' </summary>
    Public Property WireAppearance As GH_WireAppearance
      Get
        Return m_wire_appearance
      End Get
      Set(ByVal value As GH_WireAppearance)
        m_wire_appearance = value
      End Set
    End Property

    ''' <summary>
    ''' Defaults to True, which is also what Read leaves in place when DrawTag is missing from the
    ''' archive.
    ''' </summary>
    Private m_draw_tag As Boolean = True

    ''' <summary>
    ''' Access property to the Receiver tag renderer switch.
    ''' </summary>
    Public Property DrawTag As Boolean
      Get
        Return m_draw_tag
      End Get
      Set(value As Boolean)
        m_draw_tag = value
        ' The solution is expired with False, so no immediate recompute is requested. All canvases
        ' are then redrawn so the tag change becomes visible.
        ExpireSolution(False)
        Instances.RedrawAll()
      End Set
    End Property

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    ''' <summary>
    ''' Represents this Parameter's Unique ID
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("9d9ab0e0-d398-4523-b7ac-f224dad00d10")
      End Get
    End Property

    ''' <summary>
    ''' Represents this parameters exposure level.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quinary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.IconPanel_Receiver
      End Get
    End Property

    Public Overrides ReadOnly Property InstanceDescription As String
      Get
        ' With no sources the text is fixed, even if data is still present.
        If (SourceCount = 0) Then
          Return "Empty receiver"
        End If
        Dim _Type_name As String = "Objects"
        If (VolatileDataCount = 1) Then
          ' For exactly one value the text embeds its string form. Example: a receiver named R
          ' holding 5 reads "R (Value: 5 {Objects})". The type label is always the literal
          ' "Objects".
          Return String.Concat(New String() {Name, " (Value: ", VolatileData.AllData(True).First().ToString, " {", _Type_name, "})"})
        End If
        ' Any other count takes this branch, including zero when sources are connected. Example: 3
        ' values give "R (Collection of 3 Objects)".
        Return String.Concat(New String() {Name, " (Collection of ", VolatileDataCount.ToString, " ", _Type_name, ")"})
      End Get
    End Property

    Public Overrides Function AppendMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown) As Boolean
      Menu_AppendItem(menu, "Collection of " + TypeName)
      Menu_AppendSeparator(menu)
      Menu_AppendPreviewItem(menu)
      Menu_AppendDrawTag(menu)
      Menu_AppendWireDisplay(menu)
      Menu_AppendDisconnectWires(menu)
      Menu_AppendDestroyPersistent(menu)
      Menu_AppendInternaliseData(menu)
      Menu_AppendSeparator(menu)

      ' The Simplify Geometry item and its separator appear only when the workbench menu setting
      ' for joining is on.
      If Workbench.ParameterWorkbenchMenu.Join Then
        Menu_AppendItem(menu, "Simplify Geometry", AddressOf JoinGeometry, True)
        Menu_AppendSeparator(menu)
      End If

      Menu_AppendSeparator(menu)
      Menu_AppendGotoSources(menu)
      Menu_AppendExtractParameter(menu)
      Menu_AppendSeparator(menu)
      Menu_AppendRuntimeMessages(menu)
      Return True
    End Function

    Protected Sub Menu_AppendGotoSources(ByVal menu As ToolStripDropDown)
      ' The item is added only if the workbench allows it. It is enabled or disabled according to
      ' Menu_CanGotoSources.
      If Workbench.ParameterWorkbenchMenu.GotoSources Then
        Menu_AppendItem(menu, "Show Sources", AddressOf Menu_GotoSource, Menu_CanGotoSources())
        Menu_AppendSeparator(menu)
      End If
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim help = Grasshopper.CentralSettings.HelpServer
      ' With no help server, or with a browser setting other than "Grasshopper", a fixed fallback
      ' address is returned. Otherwise the bundled receiver page is passed through
      ' ReplacePageContent.
      If help Is Nothing OrElse Not Grasshopper.CentralSettings.HelpBrowser = "Grasshopper" Then
        Return "http://help.example/labs/explode"
      End If

      Dim page = My.Resources.HelpResources.param_receiver
      If (help IsNot Nothing) Then
        Return help.ReplacePageContent(page)
      End If

      Return "http://help.example/labs/explode"

    End Function

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The base result is ignored, and this method reports success whatever the base returned.
      MyBase.Write(writer)
      ' The enum is stored as its integer. For example, Receive is written as 2.
      writer.SetInt32("WireAppearance", CInt(m_wire_appearance))
      writer.SetBoolean("DrawTag", m_draw_tag)
      Return True
    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      MyBase.Read(reader)
      ' Each key is read only when present, so an archive lacking one keeps that field's current
      ' value.
      If reader.ItemExists("WireAppearance") Then
        m_wire_appearance = CType(reader.GetInt32("WireAppearance"), GH_WireAppearance)
      End If
      If reader.ItemExists("DrawTag") Then
        m_draw_tag = reader.GetBoolean("DrawTag")
      End If
      Return True
    End Function

#End Region

  End Class
End Namespace
