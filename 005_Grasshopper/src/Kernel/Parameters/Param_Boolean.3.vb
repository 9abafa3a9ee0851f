' Holds a Boolean parameter that stores persistent True/False values, prompts for them on the
' Rhino command line, and can negate every value that flows through it. The Invert flag is the
' only state added here. The context menu toggles it, OnVolatileDataCollected applies it after
' data is gathered, StateTags displays it, RemoveEffects clears it, and Write/Read persist it. The
' single-value menu and its click handler work as a pair: the handler matches on the item captions
' "False" and "True" and replaces the persistent data with exactly one value.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a Boolean scalar parameter.
  ''' </summary>
  Public Class Param_Boolean
    Inherits GH_PersistentParam(Of GH_Boolean)

#Region " Constructor "

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("布尔", "Bool", "包含一组布尔值", "Params", "Primitive"))
    End Sub

#End Region

#Region " Interfaces "

    Protected Overrides Function InstantiateT() As GH_Boolean
      Return New GH_Boolean
    End Function
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Boolean
      ' Only a raw Boolean is wrapped directly here; any other input returns Nothing from this
      ' method.
      If TypeOf data Is Boolean Then Return New GH_Boolean(DirectCast(data, Boolean))
      Return Nothing
    End Function

#End Region

#Region " Value Boundary Display "

    ''' <summary>
    ''' Boolean parameters have no manipulation gumballs.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Boolean) As GH_GetterResult
      ' Always cancels, so the single-value prompt never produces a value.
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Boolean parameters have no manipulation gumballs.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Boolean)) As GH_GetterResult
      ' Values are collected until the user presses Enter, with one value asked for on each pass.
      ' When the loop ends through Enter, i is one more than the number of values picked. Example:
      ' picking True, then False, then Enter leaves i = 3 and two values, and the method returns
      ' success.
      value = New List(Of GH_Boolean)()
      Dim i As Integer = 0
      While True
        ' Prepare a new GET object for every iteration of the loop.
        Dim gp As New Rhino.Input.Custom.GetOption()
        ' AcceptNothing lets Enter come back as GetResult.Nothing, which is the loop's only exit
        ' other than cancelling.
        gp.AcceptNothing(True)

        i += 1
        If (i = 1) Then
          gp.SetCommandPrompt("指定第一个布尔值。")
        ElseIf (i = 2) Then
          gp.SetCommandPrompt("指定第二个布尔值或按回车键接受。")
        ElseIf (i = 3) Then
          gp.SetCommandPrompt("指定第三个布尔值或按回车键接受。")
        ElseIf (i = 4) Then
          gp.SetCommandPrompt("指定第四布尔....噢，现在你明白了。")
        Else
          ' From the fifth prompt on, the ordinal is formatted from the counter.
          gp.SetCommandPrompt(String.Format("指定第#{0}个布尔值或按回车键接受。", i))
        End If

        ' These English option names are the ones matched in the Select below.
        gp.AddOption("True")
        gp.AddOption("False")

        Select Case gp.Get()
          Case Rhino.Input.GetResult.Nothing
            ' User pressed return. Terminate the loop.
            Exit While

          Case Rhino.Input.GetResult.[Option]
            Select Case gp.Option().EnglishName
              Case "True"
                value.Add(New GH_Boolean(True))
              Case "False"
                value.Add(New GH_Boolean(False))
              Case Else
            End Select
          ' Escape or any other result returns cancel, even if some values were already added to
          ' the list.
          Case Else
            'Did not get a valid option selection back.
            Return GH_GetterResult.cancel
        End Select
      End While

      ' i = 1 means Enter was pressed at the very first prompt, so no value was given and the
      ' result is cancel.
      If i = 1 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

#End Region

#Region " Boolean Inversion "

    ''' <summary>
    ''' Tells whether collected values are negated. It is off by default and is reset by
    ''' RemoveEffects and at the start of Read.
    ''' </summary>
    Private m_invert As Boolean = False
    Public Property Invert As Boolean
      Get
        Return m_invert
      End Get
      Set(value As Boolean)
        m_invert = value
      End Set
    End Property

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim list As GH_StateTagList = MyBase.StateTags
        ' Adds the invert tag to the base tags only while inversion is on.
        If m_invert Then
          list.Add(New GH_StateTag_Invert)
        End If
        Return list
      End Get
    End Property

#End Region

#Region " Exposure "

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

#End Region

#Region " Menu Extensions "

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Boolean_24x24
      End Get
    End Property

#End Region

#Region " HTML Help Support "

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim S As New HTML.GH_HtmlFormatter(Me) With {
          .Title = "布尔(Boolean)参数",
          .Description = "表示一组布尔(True/False)值。布尔参数能够存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。",
          .ContactURI = "https://discourse.teltera.com/"
      }

      S.AddRemark("通过勾选参数菜单中的““反相””选项，可以动态反相通过此参数的布尔值。", HTML.GH_HtmlFormatterPalette.Black, HTML.GH_HtmlFormatterPalette.White)
      S.AddRemark("布尔参数接受多种格式的数据。当面对数字数据(整数型和浮点型)等于零的值都将转换为False时，非零值将变为True。任何其他数据类型都转换为文本表示，然后通过系统标准布尔解析器例程进行输入。<BR>" & Environment.NewLine &
                  "若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", HTML.GH_HtmlFormatterPalette.Black, HTML.GH_HtmlFormatterPalette.White)

      Return S.HtmlFormat()
    End Function

#End Region

#Region " Menu Extensions "

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      ' Output parameters get no Invert item from this menu.
      If Me.Kind = GH_ParamKind.output Then Return
      ' The item is checked while Invert is on. It is passed to Menu_MoveItem along with the
      ' captions of the existing data-mapping items, which set where it is placed.
      Menu_MoveItem(Menu_AppendItem(menu, "反相(&I)", AddressOf Menu_InvertClick, My.Resources.Res_ContextMenu.Modifier_Invert_16x16, True, Me.Invert), New String() {"简化(&Simplify)", "Graft", "Flatten", "Reverse"})
    End Sub
    Protected Sub Menu_InvertClick(ByVal sender As Object, ByVal e As EventArgs)
      ' The undo record is taken before the flag flips, so undo restores the previous setting.
      RecordUndoEvent("反相")
      Me.Invert = Not Me.Invert
      ' For an output parameter the owner is expired too, before the solution is expired.
      If Me.Kind = GH_ParamKind.output Then
        Me.ExpireOwner()
      End If
      Me.ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim menu_SetValue As New ToolStripMenuItem(String.Format("设置{0}(&S)", TypeName))

      ' The current value is check-marked only when exactly one persistent value exists; otherwise
      ' both items appear unchecked.
      If (PersistentDataCount = 1) Then
        Menu_AppendItem(menu_SetValue.DropDown, "False", AddressOf Menu_SingleBooleanValueMouseClick, True, (Not PersistentData.DataItem(0).Value))
        Menu_AppendItem(menu_SetValue.DropDown, "True", AddressOf Menu_SingleBooleanValueMouseClick, True, PersistentData.DataItem(0).Value)
      Else
        Menu_AppendItem(menu_SetValue.DropDown, "False", AddressOf Menu_SingleBooleanValueMouseClick, True, False)
        Menu_AppendItem(menu_SetValue.DropDown, "True", AddressOf Menu_SingleBooleanValueMouseClick, True, False)
      End If

      Return menu_SetValue
    End Function

    Protected Sub Menu_SingleBooleanValueMouseClick(ByVal sender As Object, ByVal e As EventArgs)
      Dim toggle As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
      RecordPersistentDataEvent("设置布尔")

      ' Dispatches on the captions set in Menu_CustomSingleValueItem. Either choice clears all
      ' persistent data and stores that single value.
      Select Case toggle.Text
        Case "False"
          PersistentData.Clear()
          PersistentData.Append(New GH_Boolean(False))
          OnObjectChanged(GH_ObjectEventType.PersistentData)

        Case "True"
          PersistentData.Clear()
          PersistentData.Append(New GH_Boolean(True))
          OnObjectChanged(GH_ObjectEventType.PersistentData)

        Case Else

      End Select

      ' The solution is expired even when the caption matched neither case.
      Me.ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

#End Region

#Region " Collected Data Modification "

    ''' <summary>
    ''' Runs after data collection. When Invert is on, each non-null item in every branch is
    ''' replaced by a new GH_Boolean holding the opposite value, so True becomes False. Null items
    ''' stay null.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      If (Me.Invert) Then
        For Each list In m_data.Branches
          For i As Integer = 0 To list.Count - 1
            If (list(i) IsNot Nothing) Then
              list(i) = New GH_Boolean(Not list(i).Value)
            End If
          Next
        Next
      End If
    End Sub

#End Region

    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      ' Clearing effects also switches inversion off.
      m_invert = False
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{CB95DB89-6165-43b6-9C41-5702BC5BF137}")
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim rc As Boolean = MyBase.Write(writer)
      ' The key is written only when inversion is on; Read falls back to off when it is absent.
      If (Me.m_invert) Then
        writer.SetBoolean("InvertBooleans", Me.m_invert)
      End If
      Return rc
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)
      ' Reset first, so a file with neither key reads as not inverted.
      Me.m_invert = False

      ' Both keys are accepted. InvertBooleans is read last, so when it is present its value is
      ' the one kept.
      reader.TryGetBoolean("NegateStream", m_invert)
      reader.TryGetBoolean("InvertBooleans", Me.m_invert)

      Return rc
    End Function

  End Class

End Namespace
