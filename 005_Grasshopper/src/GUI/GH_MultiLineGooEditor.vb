' Edits Grasshopper goo data as plain text, one value per line, in the DataBox text box.
' SetDataTree writes each branch as a path header line (a colon followed by the path) and then its
' values, and GetDataTree parses the text back into a tree of a chosen goo type. Values pass
' through each goo's proxy: FormatInstance writes them and FromString reads them. Null or
' unformattable items become the "<null>" marker. The text written by the Set methods is kept as a
' baseline, and Modified compares the current text against it.
Imports System.Collections.Generic
Imports System.Text
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.GUI
Public Class GH_MultilineGooEditor
  Inherits UserControl

  ''' <summary>
  ''' A VB Like pattern: a colon, an opening brace, at least one character, and a closing brace at
  ''' the end. ":{0;1}" matches, but ":{}" does not.
  ''' </summary>
  Private Const PathMask As String = ":{?*}"

  ''' <summary>
  ''' Creates a new instance of the GH_MultilineGooEditor class.
  ''' </summary>
  Public Sub New()
    InitializeComponent()
    Me.Width = Global_Proc.UiAdjust(200)
    Me.Height = Global_Proc.UiAdjust(300)
  End Sub

  Private m_parsePaths As Boolean = True
  Public Property ParsePaths As Boolean
    Get
      Return m_parsePaths
    End Get
    Set(ByVal value As Boolean)
      m_parsePaths = value
    End Set
  End Property

  Private m_original As String = Nothing
  ''' <summary>
  ''' With no baseline, any non-empty text counts as modified. Assigning either True or False
  ''' records the current text as the new baseline.
  ''' </summary>
  Public Property Modified As Boolean
    Get
      If m_original Is Nothing Then
        Return (DataBox.TextLength <> 0)
      Else
        Return Not DataBox.Text.Equals(m_original, StringComparison.Ordinal)
      End If
    End Get
    Set(ByVal value As Boolean)
      m_original = DataBox.Text
    End Set
  End Property

  <Obsolete("This control now supports trees, so consider calling SetDataTree() instead")>
  Public Sub SetDataList(ByVal data As IEnumerable(Of IGH_Goo))
    Dim sb As New System.Text.StringBuilder
    If (data IsNot Nothing) Then
      For Each goo As IGH_Goo In data
        If (goo Is Nothing) Then
          sb.AppendLine("<null>")
        Else
          Dim proxy As IGH_GooProxy = goo.EmitProxy
          If proxy Is Nothing Then
            sb.AppendLine("<null>")
          Else
            sb.AppendLine(proxy.FormatInstance)
          End If
        End If
      Next
    End If

    DataBox.Text = sb.ToString
    m_original = sb.ToString
  End Sub

  <Obsolete("This control now supports trees, so consider calling SetDataTree() instead")>
  Public Function GetDataList(Of T As {IGH_Goo})(defaultInstance As T) As List(Of T)
    Dim L As List(Of T) = New List(Of T)()
    Dim lines As String() = DataBox.Lines

    For Each line As String In lines
      Try
        If String.IsNullOrEmpty(line) Then Continue For
        If ParsePaths AndAlso line Like PathMask Then Continue For

        If String.Equals(line.Trim(), "<null>", StringComparison.OrdinalIgnoreCase) Then
          L.Add(Nothing)
          Continue For
        End If

        ' A fresh instance is made for each line, so T needs a parameterless constructor. Without
        ' one, the exception is swallowed and the line is lost.
        Dim obj As Object = Activator.CreateInstance(GetType(T))
        If obj Is Nothing Then Continue For
        Dim goo As IGH_Goo = TryCast(obj, IGH_Goo)
        If goo Is Nothing Then Continue For
        Dim proxy As IGH_GooProxy = goo.EmitProxy
        If proxy Is Nothing Then Continue For
        If Not proxy.FromString(line) Then Continue For
        ' On success, the proxy's owner is the parsed value, cast back to T.
        L.Add(DirectCast(proxy.ProxyOwner, T))
      Catch ex As Exception
      'Yeah let's just ignore this throughout the whole thing.
      End Try
    Next

    Return L
  End Function

  Public Sub SetDataTree(data As IGH_Structure)
    Dim sb As New StringBuilder()

    If data IsNot Nothing Then

      Dim bHasPaths As Boolean = True
      ' caso tenga un solo caso y que sea el path 0,
      ' puede asumir que no necesita el theroy of paths
      If data.PathCount = 1 AndAlso data(0) = New GH_Path(0) Then bHasPaths = False

      For i As Integer = 0 To data.PathCount - 1
        Dim path As GH_Path = data(i)
        Dim branch As IList = data.Branch(i)

        'Write path line
        If bHasPaths Then sb.AppendLine(":" & path.ToString)

        'Write values
        For Each item As Object In branch


          If (item Is Nothing) Then
            sb.AppendLine("<null>")
          Else
            Dim Goo_data As IGH_Goo = TryCast(item, IGH_Goo)
            If Goo_data Is Nothing Then
              sb.AppendLine("<null>")
              Continue For
            End If
            Dim proxy As IGH_GooProxy = Goo_data.EmitProxy
            If proxy Is Nothing Then
              sb.AppendLine("<null>")
            Else
              sb.AppendLine(proxy.FormatInstance)
            End If
          End If

        Next
      Next
    End If
    Dim s As String = sb.ToString
    DataBox.Text = s
    m_original = sb.ToString
  End Sub

  Public Function GetDataTree(Of T As {IGH_Goo})() As GH_Structure(Of T)

    Dim tree As New GH_Structure(Of T)()
    ' Stays Nothing until the first header or value line, so empty text returns an empty tree.
    Dim branch As List(Of T) = Nothing
    Dim path As New GH_Path(0)

    For Each line As String In DataBox.Lines
      If Not String.IsNullOrEmpty(line) Then

        Try
          Dim obj As Object
          Dim goo As IGH_Goo
          Dim proxy As IGH_GooProxy

          If ParsePaths AndAlso line Like PathMask Then
            ' The trimmed line minus its leading colon, for example "{0;1}". If GH_Path cannot
            ' parse it, the line falls through and is tried as a value instead.
            Dim subpath As String = line.Trim().Substring(1)
            Dim pth As New GH_Path()
            If pth.FromString(subpath) Then
              ' A new header first appends the branch collected so far under the previous path. A
              ' header right after another header passes an empty list.
              If branch IsNot Nothing Then tree.AppendRange(branch, path)
              branch = New List(Of T)()
              path = pth
              Continue For
            End If
          End If

          If branch Is Nothing Then branch = New List(Of T)()

          If String.Equals(line.Trim(), "<null>", StringComparison.OrdinalIgnoreCase) Then
            branch.Add(Nothing)
            Continue For
          End If

          obj = Activator.CreateInstance(GetType(T))
          If obj Is Nothing Then Continue For
          goo = TryCast(obj, IGH_Goo)
          If goo Is Nothing Then Continue For
          proxy = goo.EmitProxy
          If proxy Is Nothing Then Continue For
          If Not proxy.FromString(line) Then Continue For
          branch.Add(DirectCast(proxy.ProxyOwner, T))
        Catch ex As Exception
        'Let's not do anything
        End Try
      End If
    Next

    ' Appends the last branch, since only a following header would flush it otherwise.
    If branch IsNot Nothing Then tree.AppendRange(branch, path)

    Return tree
  End Function

  Private Sub DataBox_Enter(sender As Object, e As EventArgs) Handles DataBox.Enter
    ' Re-raises the text box's Enter as this control's GotFocus, so handlers attached to the
    ' editor see the focus arrive.
    Me.InvokeGotFocus(Me, e)
  End Sub
End Class
End Namespace
