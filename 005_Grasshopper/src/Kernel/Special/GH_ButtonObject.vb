' Outputs one of two user-defined values depending on whether a button is being held down. The two
' text expressions are parsed by EvaluateExpressions into cached goo values and error messages,
' and CollectVolatileData_Custom then reports those errors and places the cached value for the
' current state into branch {0}. ButtonDown is the shared state: the canvas attributes and the
' remote-panel proxy set it on mouse down and clear it on mouse up, and each expires the solution
' so the new value gets collected. Setting an expression discards its cached value, so
' EvaluateExpressions must run after any change and before the next solution; the menu handlers
' and Read both do this.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.RemotePanel

Namespace Grasshopper.Kernel.Special
  Public Class GH_ButtonObject
    Inherits GH_Param(Of IGH_Goo)
    Implements IRcpAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Button", "Button", "Button object with two values", "Params", "Input"))
    End Sub

#Region " RIO Protection "
    ''' <summary>
    ''' Set only by mouse handling (canvas attributes or the remote-panel proxy) and forced back to
    ''' False by Read, so a loaded file never starts in the pressed state.
    ''' </summary>
    Private m_buttonDown As Boolean = False
    Public Property ButtonDown() As Boolean
      Get
        Return m_buttonDown
      End Get
      Set(ByVal value As Boolean)
        m_buttonDown = value
      End Set
    End Property
#End Region

#Region "Inputs/Ouputs"
    ''' <summary>
    ''' The defaults are already parsed into matching goo values below, so a new button outputs
    ''' False or True without EvaluateExpressions ever being called.
    ''' </summary>
    Private m_expNormal As String = "False"
    Private m_expPressed As String = "True"
    Private m_valNormal As IGH_Goo = New GH_Boolean(False)
    Private m_valPressed As IGH_Goo = New GH_Boolean(True)
    ''' <summary>
    ''' Filled by EvaluateExpressions and kept until its next run, so the same errors are
    ''' re-reported on every solution until the expressions are fixed.
    ''' </summary>
    Private m_exceptions As New List(Of String)

    Public Property ExpressionNormal() As String
      Get
        Return m_expNormal
      End Get
      Set(ByVal value As String)
        m_expNormal = value
        ' The stale value is dropped rather than kept, so until EvaluateExpressions runs the
        ' normal state appends Nothing.
        m_valNormal = Nothing
      End Set
    End Property
    Public Property ExpressionPressed() As String
      Get
        Return m_expPressed
      End Get
      Set(ByVal value As String)
        m_expPressed = value
        m_valPressed = Nothing
      End Set
    End Property
    Friend ReadOnly Property ValueNormal() As IGH_Goo
      Get
        Return m_valNormal
      End Get
    End Property
    Friend ReadOnly Property ValuePressed() As IGH_Goo
      Get
        Return m_valPressed
      End Get
    End Property

    Public Sub EvaluateExpressions()
      ' An empty expression means that state contributes no data at all, so the parameter is
      ' marked optional in that case.
      Me.Optional = String.IsNullOrEmpty(ExpressionPressed) OrElse String.IsNullOrEmpty(ExpressionNormal)

      m_exceptions.Clear()
      Dim nrm As GH_Variant = GH_Convert.ParseExpression(ExpressionNormal, True)
      Dim pre As GH_Variant = GH_Convert.ParseExpression(ExpressionPressed, True)

      ' ParseExpression gives an empty variant, not Nothing, for text it cannot evaluate.
      If nrm Is Nothing OrElse (nrm.Type = GH_VariantType.null AndAlso Not String.IsNullOrEmpty(ExpressionNormal)) Then m_exceptions.Add("Expression: """ & ExpressionNormal & """ could not be evaluated")
      ' An empty expression also parses to a null variant, but the IsNullOrEmpty test keeps it
      ' from being reported; for example, a pressed text of "" yields no error, while "1+" would.
      If pre Is Nothing OrElse (pre.Type = GH_VariantType.null AndAlso Not String.IsNullOrEmpty(ExpressionPressed)) Then m_exceptions.Add("Expression: """ & ExpressionPressed & """ could not be evaluated")

      ' The cached value is taken from whatever the variant converts to, including an unparseable
      ' one; only a variant that is Nothing leaves the cache Nothing.
      m_valNormal = If(nrm Is Nothing, Nothing, nrm.ToGoo())
      m_valPressed = If(pre Is Nothing, Nothing, pre.ToGoo())
    End Sub

    Protected Overrides Sub CollectVolatileData_Custom()
      ' Errors are raised before data is rebuilt, once per solution, from the list kept by the
      ' last EvaluateExpressions call.
      For Each exc As String In m_exceptions
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, exc)
      Next


      m_data.Clear()

      ' EnsurePath creates branch {0} even when nothing is appended, so the output always has
      ' exactly that one branch, empty or holding a single item.
      Dim pth As New GH_Path(0)
      m_data.EnsurePath(pth)

      ' Whether to append is decided by the expression text, not the cached value, so a non-empty
      ' expression that failed to parse still appends its cached value.
      If m_buttonDown Then
        If Not String.IsNullOrEmpty(m_expPressed) Then
          m_data.Append(m_valPressed, pth)
        End If
      Else
        If Not String.IsNullOrEmpty(m_expNormal) Then
          m_data.Append(m_valNormal, pth)
        End If
      End If
    End Sub
#End Region

#Region " IG Methods "

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ButtonObjectAttributes(Me)
    End Sub
    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ButtonObject_24x24
      End Get
    End Property
    ''' <summary>
    ''' The data is produced here in CollectVolatileData_Custom from the expressions rather than
    ''' taken from sources.
    ''' </summary>
    Public Overrides ReadOnly Property DataType() As GH_ParamData
      Get
        Return GH_ParamData.local
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{A8B97322-2D53-47cd-905E-B932C3CCD74E}")
      End Get
    End Property
    Public Overrides ReadOnly Property IconCapableUI As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Each state gets a text box in the context menu; typing only recolours it through
    ''' Menu_ExpressionTextChanged, and the new expression is committed only when Enter is pressed.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      Dim nrml As ToolStripMenuItem = Menu_AppendItem(menu, "Normal state")
      Dim prsd As ToolStripMenuItem = Menu_AppendItem(menu, "Pressed state")

      nrml.ToolTipText = "Represents the value of the button in the unpressed state"
      prsd.ToolTipText = "Represents the value of the button in the depressed state"

      Menu_AppendTextItem(nrml.DropDown, ExpressionNormal, AddressOf Menu_ExpressionNormalKeyDown, AddressOf Menu_ExpressionTextChanged, True)
      Menu_AppendTextItem(prsd.DropDown, ExpressionPressed, AddressOf Menu_ExpressionPressedKeyDown, AddressOf Menu_ExpressionTextChanged, True)
    End Sub
    ''' <summary>
    ''' The undo event is recorded before the property changes, so undo restores the old expression;
    ''' evaluation precedes the expiry, so the new solution reads the new cached value.
    ''' </summary>
    Private Sub Menu_ExpressionNormalKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      If (e.KeyCode = Keys.Enter) Then
        Me.RecordUndoEvent("Button Expression")
        Me.ExpressionNormal = sender.Text
        Me.EvaluateExpressions()
        Me.ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_ExpressionPressedKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      If (e.KeyCode = Keys.Enter) Then
        Me.RecordUndoEvent("Button Expression")
        Me.ExpressionPressed = sender.Text
        Me.EvaluateExpressions()
        Me.ExpireSolution(True)
      End If
    End Sub
    ''' <summary>
    ''' Gives live feedback while typing: red text when the expression parses to a null variant,
    ''' normal text otherwise. Nothing is stored here.
    ''' </summary>
    Private Sub Menu_ExpressionTextChanged(ByVal sender As GH_MenuTextBox, ByVal text As String)
      Dim result As GH_Variant = GH_Convert.ParseExpression(text, True)
      If result.Type = GH_VariantType.null Then
        sender.TextBoxItem.ForeColor = Color.Red
      Else
        sender.TextBoxItem.ForeColor = SystemColors.ControlText
      End If
    End Sub

    ''' <summary>
    ''' Only the two expression strings are saved; the cached values and button state are rebuilt or
    ''' reset on Read.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetString("ExpressionNormal", Me.ExpressionNormal)
      writer.SetString("ExpressionPressed", Me.ExpressionPressed)
      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' The expression setters clear the cached values, so EvaluateExpressions must run here to
    ''' rebuild them before the base class reads the rest.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Me.ButtonDown = False
      Me.ExpressionNormal = reader.GetString("ExpressionNormal")
      Me.ExpressionPressed = reader.GetString("ExpressionPressed")
      EvaluateExpressions()
      Return MyBase.Read(reader)
    End Function
#End Region

#Region "IRcpAwareObject"
    Public Function PublishRcpItem() As IRcpItem Implements IRcpAwareObject.PublishRcpItem
      Return New GH_ButtonPublishProxy(Me)
    End Function
    ''' <summary>
    ''' Remote control panel item that mirrors the button: it draws the pressed or normal look and
    ''' drives the owner's ButtonDown the same way the canvas attributes do.
    ''' </summary>
    Public Class GH_ButtonPublishProxy
      Inherits RcpDocumentObjectItem(Of GH_ButtonObject)

      Public Sub New(ByVal owner As GH_ButtonObject)
        MyBase.New(owner)
      End Sub

      Public Overrides ReadOnly Property DesiredHeight() As Integer
        Get
          Return UiAdjust(20)
        End Get
      End Property

      ''' <summary>
      ''' Smoothing is turned off for crisp rectangle edges and set to high quality on exit. When
      ''' the owner is gone, an error frame with "Button missing" is drawn instead.
      ''' </summary>
      Public Overrides Sub Render(ByVal G As System.Drawing.Graphics)
        G.SmoothingMode = Drawing2D.SmoothingMode.None

        If (Me.Owner Is Nothing) Then
          Dim rec As Rectangle = Me.ClientBounds
          Dim pen As New Pen(RcpItem.ErrorHint, 2.0F)
          G.DrawRectangle(pen, rec)
          pen.Dispose()

          Dim brush As New SolidBrush(RcpItem.ErrorHint)
          G.DrawString("Button missing", GH_FontServer.StandardBold, brush, Me.TextBounds, GH_TextRenderingConstants.NearCenter)
          brush.Dispose()
        Else
          Dim fillColour, borderColour As Color
          ' Fill and border colours come from Rhino's paint settings, picking the pressed or
          ' normal entries from the owner's current ButtonDown state.
          fillColour = RcpItem.RhinoColour(If(Owner.ButtonDown, Rhino.ApplicationSettings.PaintColor.PressedStart, Rhino.ApplicationSettings.PaintColor.NormalStart))
          borderColour = RcpItem.RhinoColour(If(Owner.ButtonDown, Rhino.ApplicationSettings.PaintColor.PressedBorder, Rhino.ApplicationSettings.PaintColor.NormalBorder))

          Dim Brush1 As New SolidBrush(fillColour)
          G.FillRectangle(Brush1, Me.ClientBounds)
          Brush1.Dispose()
          Dim Pen As New Pen(borderColour, 2.0F)
          G.DrawRectangle(Pen, Me.ClientBounds)
          Pen.Dispose()

          Dim Brush As New SolidBrush(RcpItem.RhinoColour(Rhino.ApplicationSettings.PaintColor.TextEnabled))
          G.DrawString(Owner.NickName, GH_FontServer.StandardBold, Brush, Me.TextBounds, GH_TextRenderingConstants.CenterCenter)
          Brush.Dispose()
        End If

        G.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
      End Sub
      ''' <summary>
      ''' A left press inside the item presses the owner and re-solves; returning Capture routes the
      ''' matching MouseUp back to this item even if the cursor has left it.
      ''' </summary>
      Public Overrides Function MouseDown(ByVal e As System.Windows.Forms.MouseEventArgs) As GH_ObjectResponse
        If (e.Button = MouseButtons.Left) Then
          If (Me.ClientBounds.Contains(e.Location) AndAlso Me.Owner IsNot Nothing) Then
            Me.Owner.ButtonDown = True
            Me.Owner.ExpireSolution(True)
            Return GH_ObjectResponse.Capture
          End If
        End If
        Return MyBase.MouseDown(e)
      End Function
      ''' <summary>
      ''' The release is handled only if the owner is still pressed. When both values have equal
      ''' script variables (for example both Nothing), releasing cannot change the output, so only
      ''' the display is refreshed; with the defaults False and True the solution is expired.
      ''' </summary>
      Public Overrides Function MouseUp(ByVal e As System.Windows.Forms.MouseEventArgs) As GH_ObjectResponse

        If (e.Button = MouseButtons.Left AndAlso Me.Owner IsNot Nothing AndAlso Me.Owner.ButtonDown) Then
          Me.Owner.ButtonDown = False
          If EqualityComparer(Of Object).Default.Equals(Me.Owner.ValueNormal?.ScriptVariable(), Me.Owner.ValuePressed?.ScriptVariable()) Then
            Me.Owner.OnDisplayExpired(False)
          Else
            Me.Owner.ExpireSolution(True)
          End If
          Return GH_ObjectResponse.Release
        End If
        Return MyBase.MouseUp(e)
      End Function
    End Class
#End Region

  End Class

End Namespace
