' Wraps a .NET String as Grasshopper data, and a null value stays distinct from an empty string
' through validity, casting and serialization. CastFrom accepts any non-null object by taking its
' ToString text. CastTo and the quick-cast interface give the text out only as a string, and every
' other quick-cast target throws InvalidCastException. Write records a null flag before the text,
' and Read checks that flag first, so both must keep the same key names. The private proxy lets
' the property grid accept any input as text and reports its length and whether it spans several
' lines.
Imports System
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Collections
Imports Grasshopper.Kernel.Types
Imports System.Drawing
Imports GH_IO.Serialization
Imports System.ComponentModel
Imports GH_IO.Types
Imports System.Windows.Forms.Design
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Represents a single Text data.
  ''' </summary>
Public Class GH_String
      Inherits GH_Goo(Of String)
      Implements IGH_QuickCast

#Region "Constructors"

      Public Sub New()
          MyBase.New()
      End Sub
      Public Sub New(ByVal str As String)
          MyBase.New(str)
      End Sub
      Public Sub New(ByVal other As GH_String)
          ' Strings are immutable, so sharing the other instance's reference is enough to
          ' duplicate it.
          MyBase.New(other.m_value)
      End Sub

#End Region

#Region "Methods"

      Public Overrides Function Duplicate() As IGH_Goo
          Return DuplicateString()
      End Function
      Public Function DuplicateString() As GH_String
          Return New GH_String(Me)
      End Function

      Public Overrides ReadOnly Property IsValid() As Boolean
          Get
              ' A null value is the only invalid state; an empty string counts as valid.
              Return (m_value IsNot Nothing)
          End Get
      End Property

      Public Overrides Function ToString() As String
          ' Null prints as an empty string, so display code never receives Nothing.
          If (m_value Is Nothing) Then Return String.Empty
          Return m_value
      End Function

      Public Overrides ReadOnly Property TypeDescription() As String
          Get
              Return "A Unicode textual String"
          End Get
      End Property

      Public Overrides ReadOnly Property TypeName() As String
          Get
              Return "String"
          End Get
      End Property

#Region "Casting"

      Public Overrides Function CastFrom(ByVal source As Object) As Boolean

          If (source Is Nothing) Then
              Return False
          ElseIf (TypeOf source Is GH_String) Then  '---- GH_String to GH_String
              ' Copies the value as is, so a GH_String holding Nothing yields another null value
              ' yet still reports success.
              m_value = (CType(source, GH_String)).m_value
          Else
              ' Any other object becomes its ToString text: an integer 5 gives "5" and a Boolean
              ' True gives "True".
              m_value = source.ToString
          End If

          Return True
      End Function

      Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
          ' A null value refuses every cast and leaves the caller's target unchanged; otherwise Q
          ' must be String or a type String is assignable to, such as Object, and the value passes
          ' through Object so the generic CType compiles.
          If (m_value Is Nothing) Then
              Return False
          ElseIf (GetType(Q).IsAssignableFrom(GH_TypeLib.t_string)) Then

              '---- unbox as type
              Dim ptr As Object = m_value

              '---- break the box in new location 
              target = CType(ptr, Q)
              Return True

          End If

          ' Any other target fails, numeric types included; no attempt is made here to parse the
          ' text as a number.
          Return False

      End Function

#Region "IGH_QuickCast Members"

      ''' <summary>
      ''' Reports text as the quick-cast kind; of the QC_ members only QC_Text and QC_CompareTo
      ''' return a result, and all the others throw.
      ''' </summary>
      ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
          Get
              Return GH_QuickCastType.text
          End Get
      End Property

      <EditorBrowsable(ComponentModel.EditorBrowsableState.Never), Browsable(False)> _
      Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
          Throw New InvalidCastException("GH_String cannot be cast to System.Boolean")
      End Function

      <EditorBrowsable(ComponentModel.EditorBrowsableState.Never), Browsable(False)> _
      Public Function QC_Complex() As Grasshopper.Kernel.Types.Complex Implements IGH_QuickCast.QC_Complex
          Throw New InvalidCastException("GH_String cannot be cast to Grasshopper.Kernel.Types.Complex")
      End Function

      <EditorBrowsable(ComponentModel.EditorBrowsableState.Never), Browsable(False)> _
      Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
          Throw New InvalidCastException("GH_String cannot be cast to System.Int32")
      End Function

      <EditorBrowsable(ComponentModel.EditorBrowsableState.Never), Browsable(False)> _
      Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
          Throw New InvalidCastException("GH_String cannot be cast to System.Double")
      End Function

      <EditorBrowsable(ComponentModel.EditorBrowsableState.Never), Browsable(False)> _
      Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
          ' Returns the stored reference, which may be Nothing.
          Return m_value
      End Function

      <EditorBrowsable(ComponentModel.EditorBrowsableState.Never), Browsable(False)> _
      Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
          Throw New InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Point3d")
      End Function

      <EditorBrowsable(ComponentModel.EditorBrowsableState.Never), Browsable(False)> _
      Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
          Throw New InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Vector3d")
      End Function

      <EditorBrowsable(ComponentModel.EditorBrowsableState.Never), Browsable(False)> _
      Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
          Throw New InvalidCastException("GH_String cannot be cast to System.Drawing.Color")
      End Function

        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
        Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
            Throw New InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Interval")
        End Function

      ''' <summary>
      ''' Compares against the other value's text form with String.Compare, which is
      ''' culture-sensitive, so any quick-cast kind is ordered as text.
      ''' </summary>
      Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
          ' String.Compare places Nothing before any string, so null values sort first.
          Return String.Compare(m_value, other.QC_Text)
      End Function

#End Region

#End Region

#End Region

#Region "Serialization"

      Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean

          ' A separate flag is written so that Nothing round-trips as Nothing instead of becoming
          ' an empty string; the "string" entry is left out entirely for null.
          If (m_value Is Nothing) Then
              writer.SetBoolean("null_string", True)
          Else
              writer.SetBoolean("null_string", False)
              writer.SetString("string", m_value)
          End If

          Return True
      End Function
      Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
          ' The flag is read first because the "string" entry exists only when the flag was
          ' written as False.
          If reader.GetBoolean("null_string") Then
              m_value = Nothing
          Else
              m_value = reader.GetString("string")
          End If

          Return True
      End Function

#End Region

#Region "Proxy Class"
      Public Overrides Function EmitProxy() As IGH_GooProxy
          Return New GH_Proxy(Me)
      End Function

      Private Class GH_Proxy
          Inherits GH_GooProxy(Of GH_String)
          Public Sub New(ByVal Value As GH_String)
              MyBase.New(Value)
          End Sub

          Public Overrides ReadOnly Property IsParsable() As Boolean
              Get
                  Return True
              End Get
          End Property
          Public Overrides Function FromString(ByVal [in] As String) As Boolean
              ' Null input becomes an empty string, so parsing from the grid never stores an
              ' invalid value and always succeeds, matching IsParsable returning True.
              If ([in] Is Nothing) Then
                  [in] = String.Empty
              End If

              Me.m_owner.Value = [in]
              Return True
          End Function

          <ComponentModel.Category("Misc"), _
          ComponentModel.Description("Number of characters")> _
          Public ReadOnly Property Length() As Integer
              Get
                  ' Null and empty both report zero characters, which avoids reading Length on
                  ' Nothing.
                  If String.IsNullOrEmpty(Me.m_owner.Value) Then Return 0
                  Return Me.m_owner.Value.Length
              End Get
          End Property

          <ComponentModel.Category("Misc"), _
          ComponentModel.Description("True if the string contains newline characters")> _
          Public ReadOnly Property MultiLine() As Boolean
              Get
                  If String.IsNullOrEmpty(Me.m_owner.Value) Then Return False
                  ' Carriage return and line feed are tested separately, so text with a lone CR, a
                  ' lone LF or a CR+LF pair counts as multi-line.
                  If Me.m_owner.Value.Contains(vbCr) Then Return True
                  If Me.m_owner.Value.Contains(vbLf) Then Return True
                  If Me.m_owner.Value.Contains(Global_Proc.lf) Then Return True
                  Return False
              End Get
          End Property

      End Class
#End Region

  End Class

End Namespace
