' Wraps an OpenNURBS material as a Grasshopper data item that either holds its own colour channels
' and scalar properties or refers to an external RDK material by Guid. When the Guid is non-empty,
' RefreshReferenceData uses native calls to ask the RDK.rhp module to write that material's
' simulation into this object's native pointer. EmitProxy calls RefreshReferenceData first, so the
' property grid shows current values. The nested proxy exposes the channels for editing, and every
' one of its setters clears the Guid, so any manual edit turns a referenced shader into a local
' one. Write and Read persist the same keys, including the Guid, so a loaded reference can be
' refreshed again.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Utility
Imports GH_IO.Serialization
Imports RMA.OpenNURBS
Imports Grasshopper.GUI.Gradient
Imports System.ComponentModel
Imports Grasshopper.GUI.Base
Imports System.Drawing
Imports Grasshopper.Utility

Namespace Grasshopper.Kernel.Types
    ''' <summary>
    ''' Inherits the material fields directly, so the proxy and the serialization methods read and
    ''' write base-class fields such as m_diffuse without going through accessors.
    ''' </summary>
    Public Class GH_OGLShader
        Inherits OnMaterial
        Implements IGH_Goo

#Region "Members - to override OnMaterial"
        ''' <summary>
        ''' Guid of the referenced RDK material; Guid.Empty means the shader is local, and then
        ''' RefreshReferenceData makes no native calls.
        ''' </summary>
        Protected m_rdk_id As Guid = Guid.Empty
#End Region

        ''' <summary>
        ''' Win32 call used by RefreshReferenceData to test whether RDK.rhp is already loaded in the
        ''' process; it returns IntPtr.Zero when the module is absent and does not load it.
        ''' </summary>
        Public Declare Auto Function GetModuleHandle Lib "kernel32.dll" (ByVal lpModuleName As String) As IntPtr
        Public Declare Auto Function RDK_GetMaterial Lib "RDK.rhp" () As Guid
        ''' <summary>
        ''' Native entry that fills the material at on_material_ptr from the RDK material with the
        ''' given id; a False return is reported as ID_not_found.
        ''' </summary>
        Public Declare Auto Function RDK_GetMaterialSimulation Lib "RDK.rhp" (ByVal id As Guid, ByVal on_material_ptr As IntPtr) As Boolean

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Stores the reference and immediately tries to pull its data. The result code is
        ''' discarded, so if the module is not loaded or the id is unknown, the base defaults remain
        ''' while the Guid stays set.
        ''' </summary>
        Public Sub New(ByVal iRDK_ID As Guid)
            Me.New()
            Me.m_rdk_id = iRDK_ID
            Call RefreshReferenceData()
        End Sub

        ''' <summary>
        ''' Builds a local material from a colour, with emission at half the diffuse value. For
        ''' example, diffuse (200, 100, 51) gives emission (100, 50, 26), because Convert.ToInt32
        ''' rounds 25.5 half-to-even. Unlike SetFromColour, this leaves the other channels at their
        ''' base values.
        ''' </summary>
        Public Sub New(ByVal iDiffuse As Drawing.Color)
            Me.New()
            Me.m_diffuse = New OnColor(iDiffuse.R, iDiffuse.G, iDiffuse.B)
            Me.m_emission = New OnColor(System.Convert.ToInt32(0.5 * iDiffuse.R), System.Convert.ToInt32(0.5 * iDiffuse.G), System.Convert.ToInt32(0.5 * iDiffuse.B))
            Me.m_shine = 0.1 * OnMaterial.MaxShine
        End Sub

        ''' <summary>
        ''' Copies only the base material data; the RDK Guid stays empty.
        ''' </summary>
        Public Sub New(ByVal iOther As IOnMaterial)
            MyBase.New(iOther)
        End Sub

        ''' <summary>
        ''' Copy constructor used by Duplicate; it copies the base material and then the reference
        ''' Guid, without refreshing.
        ''' </summary>
        Public Sub New(ByVal iOther As GH_OGLShader)
            MyBase.New(iOther)
            Me.m_rdk_id = iOther.m_rdk_id
        End Sub

        Public Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
            Return New GH_OGLShader(Me)
        End Function

        ''' <summary>
        ''' Replaces every channel with a plain colour-derived material and drops any RDK reference.
        ''' Emission comes from Colour_Scale with factor 0.2, specular is white, and ambient,
        ''' reflection and transparent are black. Every successful CastFrom path ends here.
        ''' </summary>
        Public Sub SetFromColour(ByVal col As Drawing.Color)
            Me.m_rdk_id = Guid.Empty

            Me.m_diffuse = New OnColor(col)
            Me.m_emission = New OnColor(GH_GraphicsUtil.Colour_Scale(col, 0.2))
            Me.m_index_of_refraction = 1.0
            Me.m_material_name = String.Empty
            Me.m_reflectivity = 0.0
            Me.m_transparency = 0.0
            Me.m_shine = 0.1 * OnMaterial.MaxShine
            Me.m_ambient = New OnColor(0, 0, 0)
            Me.m_reflection = New OnColor(0, 0, 0)
            Me.m_specular = New OnColor(255, 255, 255)
            Me.m_transparent = New OnColor(0, 0, 0)
        End Sub

        ''' <summary>
        ''' Refreshes a referenced shader before wrapping it, so the grid shows the RDK values; the
        ''' result code is ignored.
        ''' </summary>
        Public Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
            Call RefreshReferenceData()
            Return New GH_OGLShader_Proxy(Me)
        End Function

        Public ReadOnly Property IsValid() As Boolean Implements IGH_Goo.IsValid
            Get
                Return MyBase.IsValid
            End Get
        End Property
        Public ReadOnly Property TypeName() As String Implements IGH_Goo.TypeName
            Get
                Return "Shader"
            End Get
        End Property
        Public ReadOnly Property TypeDescription() As String Implements IGH_Goo.TypeDescription
            Get
                Return "OpenGL Shader (display material)"
            End Get
        End Property

        Public Property RDK_ID() As Guid
            Get
                Return Me.m_rdk_id
            End Get
            Set(ByVal value As Guid)
                Me.m_rdk_id = value
            End Set
        End Property
        ''' <summary>
        ''' True whenever a reference Guid is set, whether or not the RDK material can currently be
        ''' found.
        ''' </summary>
        Public ReadOnly Property IsReferencedShader() As Boolean
            Get
                Return (Me.m_rdk_id <> Guid.Empty)
            End Get
        End Property

        ''' <summary>
        ''' Result of RefreshReferenceData: none for local shaders, success after a simulation was
        ''' copied, and two failure codes.
        ''' </summary>
        Public Enum RDK_GL_Result
            none = 0
            success = 1
            ID_not_found = 10
            RDK_not_found = 11
        End Enum

        ''' <summary>
        ''' Checks run in a fixed order. A local shader returns none at once. If RDK.rhp is not
        ''' loaded, RDK_not_found is returned before any RDK entry point is invoked, so the P/Invoke
        ''' into the plugin is attempted only when the module is present. Otherwise the native
        ''' simulation writes straight into this object's InternalPointer, overwriting its channels.
        ''' </summary>
        Public Function RefreshReferenceData() As RDK_GL_Result
            If Not Me.IsReferencedShader Then
                Return RDK_GL_Result.none
            End If

            ' Test for the module being loaded
            Dim My_RDK As System.IntPtr = GetModuleHandle("RDK.rhp")

            If My_RDK = IntPtr.Zero Then
                Return RDK_GL_Result.RDK_not_found
            Else
                If Not RDK_GetMaterialSimulation(Me.m_rdk_id, Me.InternalPointer) Then
                    Return RDK_GL_Result.ID_not_found
                End If
            End If

            Return RDK_GL_Result.success
        End Function

        ''' <summary>
        ''' Prefixes "RDK " for referenced shaders and appends the name when one is set. For
        ''' example, a referenced shader named Glass gives "RDK Material (Glass)", while a local
        ''' shader without a name gives "Material".
        ''' </summary>
        Public Overrides Function ToString() As String Implements IGH_Goo.ToString
            Dim pre As String = String.Empty
            If Me.m_rdk_id <> Guid.Empty Then
                pre = "RDK "
            End If

            If String.IsNullOrEmpty(Me.m_material_name) Then
                Return String.Format("{0}Material", pre)
            Else
                Return String.Format("{0}Material ({1})", pre, m_material_name)
            End If
        End Function

        ''' <summary>
        ''' Accepts only colour-like sources, and each of them is converted to a Drawing.Color and
        ''' passed to SetFromColour. A successful cast therefore discards any RDK reference and the
        ''' previous channels. Any other source, including another shader, returns False and leaves
        ''' the shader unchanged.
        ''' </summary>
        Public Function CastFrom(ByVal source As Object) As Boolean Implements IGH_Goo.CastFrom
            If source Is Nothing Then
                Return False
            End If

            If TypeOf source Is GH_Colour Then
                Call Me.SetFromColour(DirectCast(source, GH_Colour).Value)
                Return True
            End If

            If TypeOf source Is Drawing.Color Then
                Call Me.SetFromColour(DirectCast(source, Drawing.Color))
                Return True
            End If

            If TypeOf source Is IOnColor Then
                Dim tmp As IOnColor = DirectCast(source, IOnColor)
                ' Alpha is not carried through, because FromArgb with three components produces an
                ' opaque colour.
                Call Me.SetFromColour(Drawing.Color.FromArgb(tmp.Red, tmp.Green, tmp.Blue))
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' No conversions out are supported; target is left unchanged.
        ''' </summary>
        Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements IGH_Goo.CastTo
            Return False
        End Function

        ''' <summary>
        ''' Writes all six channels and four scalars unconditionally, and writes the name only when
        ''' it is non-empty, which Read mirrors with ItemExists. The Guid is always written, even
        ''' when empty, because Read fetches it without checking.
        ''' </summary>
        Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements IGH_Goo.Write
            writer.SetDrawingColor("diffuse", CType(m_diffuse, System.Drawing.Color))
            writer.SetDrawingColor("ambient", CType(m_ambient, System.Drawing.Color))
            writer.SetDrawingColor("emission", CType(m_emission, System.Drawing.Color))
            writer.SetDrawingColor("specular", CType(m_specular, System.Drawing.Color))
            writer.SetDrawingColor("reflect", CType(m_reflection, System.Drawing.Color))
            writer.SetDrawingColor("refract", CType(m_transparent, System.Drawing.Color))
            writer.SetDouble("shine", m_shine)
            writer.SetDouble("ior", m_index_of_refraction)
            writer.SetDouble("transparency", m_transparency)
            writer.SetDouble("reflectivity", m_reflectivity)

            If Not String.IsNullOrEmpty(m_material_name) Then
                writer.SetString("name", m_material_name)
            End If

            writer.SetGuid("rdk_id", Me.RDK_ID)
            Return True
        End Function

        ''' <summary>
        ''' Reads back the keys that Write produces. Channel colours are applied with SetRGB onto
        ''' the existing base-class colour objects, so any alpha in the stored colours is dropped.
        ''' Shine is restored raw, on the MaxShine scale rather than the proxy's 0 to 1 scale.
        ''' </summary>
        Public Function Read(ByVal reader As GH_IReader) As Boolean Implements IGH_Goo.Read
            Dim def_pen As Drawing.Color = reader.GetDrawingColor("diffuse")
            Dim abi_pen As Drawing.Color = reader.GetDrawingColor("ambient")
            Dim rfi_pen As Drawing.Color = reader.GetDrawingColor("reflect")
            Dim rfr_pen As Drawing.Color = reader.GetDrawingColor("refract")
            Dim spi_pen As Drawing.Color = reader.GetDrawingColor("specular")
            Dim emi_pen As Drawing.Color = reader.GetDrawingColor("emission")
            m_diffuse.SetRGB(def_pen.R, def_pen.G, def_pen.B)
            m_ambient.SetRGB(abi_pen.R, abi_pen.G, abi_pen.B)
            m_reflection.SetRGB(rfi_pen.R, rfi_pen.G, rfi_pen.B)
            m_transparent.SetRGB(rfr_pen.R, rfr_pen.G, rfr_pen.B)
            m_specular.SetRGB(spi_pen.R, spi_pen.G, spi_pen.B)
            m_emission.SetRGB(emi_pen.R, emi_pen.G, emi_pen.B)

            m_shine = reader.GetDouble("shine")
            m_index_of_refraction = reader.GetDouble("ior")
            m_transparency = reader.GetDouble("transparency")
            m_reflectivity = reader.GetDouble("reflectivity")
            ' A missing name becomes Nothing rather than an empty string; ToString and Write treat
            ' the two alike.
            If reader.ItemExists("name") Then
                Me.m_material_name = reader.GetString("name")
            Else
                Me.m_material_name = Nothing
            End If

            ' Restores the reference without calling RefreshReferenceData, so the channels keep
            ' their saved values until a refresh, for example through EmitProxy.
            Me.RDK_ID = reader.GetGuid("rdk_id")
            Return True
        End Function


#Region "Object-based Property Bags"
        ''' <summary>
        ''' Property-grid wrapper whose properties work on the owning shader through m_owner,
        ''' touching its base-class fields directly.
        ''' </summary>
        Public Class GH_OGLShader_Proxy
            Inherits GH_GooProxy(Of GH_OGLShader)

            Public Sub New(ByVal nValue As GH_OGLShader)
                MyBase.New(nValue)
            End Sub

            ''' <summary>
            ''' The getter rebuilds an opaque Color from the stored RGB. The setter writes RGB only
            ''' and clears RDK_ID, making the shader local so that a later refresh returns none
            ''' instead of overwriting the edit. The other five channel properties follow the same
            ''' pattern.
            ''' </summary>
            <Category("Channels"), _
             Description("Colour of the diffuse channel"), _
             RefreshProperties(RefreshProperties.All)> _
            Public Property Diffuse() As Drawing.Color
                Get
                    Return Drawing.Color.FromArgb(m_owner.m_diffuse.Red, m_owner.m_diffuse.Green, m_owner.m_diffuse.Blue)
                End Get
                Set(ByVal value As Drawing.Color)
                    m_owner.m_diffuse.SetRGB(value.R, value.G, value.B)
                    m_owner.RDK_ID = Guid.Empty
                End Set
            End Property

            <Category("Channels"), _
             Description("Colour of the specular highlight"), _
             RefreshProperties(RefreshProperties.All)> _
            Public Property Specular() As Drawing.Color
                Get
                    Return Drawing.Color.FromArgb(m_owner.m_specular.Red, m_owner.m_specular.Green, m_owner.m_specular.Blue)
                End Get
                Set(ByVal value As Drawing.Color)
                    m_owner.m_specular.SetRGB(value.R, value.G, value.B)
                    m_owner.RDK_ID = Guid.Empty
                End Set
            End Property

            <Category("Channels"), _
             Description("Colour of the ambient channel"), _
             RefreshProperties(RefreshProperties.All)> _
            Public Property Ambient() As Drawing.Color
                Get
                    Return Drawing.Color.FromArgb(m_owner.m_ambient.Red, m_owner.m_ambient.Green, m_owner.m_ambient.Blue)
                End Get
                Set(ByVal value As Drawing.Color)
                    m_owner.m_ambient.SetRGB(value.R, value.G, value.B)
                    m_owner.RDK_ID = Guid.Empty
                End Set
            End Property

            <Category("Channels"), _
             Description("Colour of the emission channel"), _
             RefreshProperties(RefreshProperties.All)> _
            Public Property Emission() As Drawing.Color
                Get
                    Return Drawing.Color.FromArgb(m_owner.m_emission.Red, m_owner.m_emission.Green, m_owner.m_emission.Blue)
                End Get
                Set(ByVal value As Drawing.Color)
                    m_owner.m_emission.SetRGB(value.R, value.G, value.B)
                    m_owner.RDK_ID = Guid.Empty
                End Set
            End Property

            <Category("Channels"), _
             Description("Colour of the transparency filter"), _
             RefreshProperties(RefreshProperties.All)> _
            Public Property Transparent() As Drawing.Color
                Get
                    Return Drawing.Color.FromArgb(m_owner.m_transparent.Red, m_owner.m_transparent.Green, m_owner.m_transparent.Blue)
                End Get
                Set(ByVal value As Drawing.Color)
                    m_owner.m_transparent.SetRGB(value.R, value.G, value.B)
                    m_owner.RDK_ID = Guid.Empty
                End Set
            End Property

            <Category("Channels"), _
             Description("Colour of the reflection filter"), _
             RefreshProperties(RefreshProperties.All)> _
            Public Property Reflection() As Drawing.Color
                Get
                    Return Drawing.Color.FromArgb(m_owner.m_reflection.Red, m_owner.m_reflection.Green, m_owner.m_reflection.Blue)
                End Get
                Set(ByVal value As Drawing.Color)
                    m_owner.m_reflection.SetRGB(value.R, value.G, value.B)
                    m_owner.RDK_ID = Guid.Empty
                End Set
            End Property

            ''' <summary>
            ''' Clamped to the range 0 to 1 with Min and then Max; for example, 1.7 becomes 1.0 and
            ''' -0.2 becomes 0.0.
            ''' </summary>
            <Category("Properties"), _
             Description("Reflection strength ({0.0 = none}, {1.0 = full}"), _
             RefreshProperties(RefreshProperties.All)> _
            Public Property Reflectivity() As Double
                Get
                    Return m_owner.m_reflectivity
                End Get
                Set(ByVal value As Double)
                    value = Math.Min(value, 1.0)
                    value = Math.Max(value, 0.0)
                    m_owner.m_reflectivity = value
                    m_owner.RDK_ID = Guid.Empty
                End Set
            End Property

            ''' <summary>
            ''' Uses the same 0 to 1 clamp as Reflectivity, so 0 is opaque and 1 is fully
            ''' transparent at most.
            ''' </summary>
            <Category("Properties"), _
             Description("Amount of transparency ({0.0 = opaque} to {1.0 = transparent})"), _
             RefreshProperties(RefreshProperties.All)> _
            Public Property Transparency() As Double
                Get
                    Return m_owner.m_transparency
                End Get
                Set(ByVal value As Double)
                    value = Math.Min(value, 1.0)
                    value = Math.Max(value, 0.0)
                    m_owner.m_transparency = value
                    m_owner.RDK_ID = Guid.Empty
                End Set
            End Property

            ''' <summary>
            ''' Exposed as a fraction of OnMaterial.MaxShine: the getter divides, and the setter
            ''' clamps and then multiplies. A value of 0.1 therefore shows the shine that the colour
            ''' constructor and SetFromColour assign.
            ''' </summary>
            <Category("Properties"), _
             Description("Shinyness of the material"), _
             RefreshProperties(RefreshProperties.All)> _
            Public Property Shine() As Double
                Get
                    Return m_owner.m_shine / OnMaterial.MaxShine
                End Get
                Set(ByVal value As Double)
                    value = Math.Min(value, 1.0)
                    value = Math.Max(value, 0.0)
                    m_owner.m_shine = value * OnMaterial.MaxShine
                    m_owner.RDK_ID = Guid.Empty
                End Set
            End Property

            ''' <summary>
            ''' Only a lower bound of 0 is enforced; there is no upper clamp.
            ''' </summary>
            <Category("Properties"), _
             Description("Index of refraction"), _
             RefreshProperties(RefreshProperties.All)> _
            Public Property IOR() As Double
                Get
                    Return m_owner.m_index_of_refraction
                End Get
                Set(ByVal value As Double)
                    value = Math.Max(value, 0.0)
                    m_owner.m_index_of_refraction = value
                    m_owner.RDK_ID = Guid.Empty
                End Set
            End Property

            ''' <summary>
            ''' Assigning Nothing or an empty string makes ToString and Write omit the name.
            ''' </summary>
            <Category("Properties"), _
             Description("Index of refraction"), _
             RefreshProperties(RefreshProperties.All)> _
            Public Property Name() As String
                Get
                    Return m_owner.m_material_name
                End Get
                Set(ByVal value As String)
                    m_owner.m_material_name = value
                    m_owner.RDK_ID = Guid.Empty
                End Set
            End Property

            ''' <summary>
            ''' Mirrors IsReferencedShader. It is read-only, so the reference is cleared only as a
            ''' side effect of editing another property.
            ''' </summary>
            <DisplayName("RDK Reference"), _
             Category("Properties"), _
             Description("True if the shader is an RDK Reference")> _
            Public ReadOnly Property IsRDKMaterial() As Boolean
                Get
                    Return (m_owner.RDK_ID <> Guid.Empty)
                End Get
            End Property

        End Class
#End Region

    End Class

End Namespace
