' Wraps a DisplayMaterial (m_value, used for display) together with up to three render-material
' references: a document content ID, serialized content XML and an .rmtl file path. Type works out
' the material kind from which reference is set, checking the ID, then the file, then the XML, and
' otherwise reporting a plain shader. Each SetFrom helper returns Nothing on success or a message
' on failure; on success it resets the references and rebuilds m_value, and CastFrom tries the
' helpers in turn. MaterialBestGuess turns the stored state back into a RenderMaterial, falling
' back to the stored XML and finally to a placeholder material.
Imports System.ComponentModel

Imports System.IO
Imports Grasshopper.GUI

Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Render


Namespace Grasshopper.Kernel.Types
  Public Class GH_Material
    Inherits GH_Goo(Of DisplayMaterial)

#Region " Special Proxy support class "
    ''' <summary>
    ''' Provides a GH_GooEditor choiche for the user.
    ''' </summary>
    Public Class GH_Material_Proxy
      Inherits GH_GooProxy(Of GH_Material)

      ''' <summary>
      ''' Exposes the owner's channels to the property grid. Each setter edits the owner's
      ''' DisplayMaterial in place and clears only RdkMaterialId.
      ''' </summary>
      Public Sub New(nValue As GH_Material)
        MyBase.New(nValue)
      End Sub

      ''' <summary>
      ''' Clearing the ID leaves any stored XML or file path untouched. After an edit, Type
      ''' therefore reports RmtlMaterial or XmlMaterial if either was set, and Shader only
      ''' otherwise.
      ''' </summary>
      <Description("Colour of the diffuse channel")>
      <Category("Channels")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Diffuse As Drawing.Color
        Get
          Return Owner.Value.Diffuse
        End Get
        Set(value As Drawing.Color)
          Owner.Value.Diffuse = value
          Owner.RdkMaterialId = Guid.Empty
        End Set
      End Property

      <Description("Colour of the specular highlight")>
      <Category("Channels")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Specular As Drawing.Color
        Get
          Return Owner.Value.Specular
        End Get
        Set(value As Drawing.Color)
          Owner.Value.Specular = value
          Owner.RdkMaterialId = Guid.Empty
        End Set
      End Property

      <Description("Colour of the emission channel")>
      <Category("Channels")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Emission As Drawing.Color
        Get
          Return Owner.Value.Emission
        End Get
        Set(value As Drawing.Color)
          Owner.Value.Emission = value
          Owner.RdkMaterialId = Guid.Empty
        End Set
      End Property

      ''' <summary>
      ''' Values are clamped into 0..1 before storing: 1.4 becomes 1.0 and -0.2 becomes 0.0.
      ''' </summary>
      <Description("Amount of transparency ({0.0 = opaque} to {1.0 = transparent})")>
      <Category("Properties")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Transparency As Double
        Get
          Return Owner.Value.Transparency
        End Get
        Set(value As Double)
          value = Math.Min(value, 1.0)
          value = Math.Max(value, 0.0)
          Owner.Value.Transparency = value
          Owner.RdkMaterialId = Guid.Empty
        End Set
      End Property

      ''' <summary>
      ''' Clamped into 0..1 like Transparency; MaterialBestGuess later multiplies it by
      ''' Material.MaxShine.
      ''' </summary>
      <Description("Shinyness of the material")>
      <Category("Properties")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Shine As Double
        Get
          Return Owner.Value.Shine
        End Get
        Set(value As Double)
          value = Math.Min(value, 1.0)
          value = Math.Max(value, 0.0)
          Owner.Value.Shine = value
          Owner.RdkMaterialId = Guid.Empty
        End Set
      End Property

      ''' <summary>
      ''' True exactly when Type would report RhinoMaterial, since that kind is decided by a
      ''' non-empty ID.
      ''' </summary>
      <Description("True if the shader is an RDK Reference")>
      <Category("Properties")>
      <DisplayName("RDK Reference")>
      Public ReadOnly Property IsRDKMaterial As Boolean
        Get
          Return (Owner.RdkMaterialId <> Guid.Empty)
        End Get
      End Property
    End Class

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Material_Proxy(Me)
    End Function

#End Region

#Region " Constructors "
    ''' <summary>
    ''' The default is a standard white material with no render references, so Type is Shader.
    ''' </summary>
    Public Sub New()
      Call SetFromColour(Drawing.Color.White)
    End Sub
    Public Sub New(rdkId As Guid)
      Call SetFromRdkId(rdkId)
    End Sub
    Public Sub New(rdkXml As String)
      Call SetFromRdkXml(rdkXml)
    End Sub
    Public Sub New(diffuse As Drawing.Color)
      Call SetFromColour(diffuse)
    End Sub
    ''' <summary>
    ''' Copies the colour channels, shine and transparency into a new DisplayMaterial with ambient
    ''' set to black. The RDK references stay empty, so Type is Shader.
    ''' </summary>
    Public Sub New(material As DisplayMaterial)
      MyBase.New(New DisplayMaterial(material.Diffuse, material.Specular, Color.Black, material.Emission, material.Shine, material.Transparency))
    End Sub
    Public Sub New(material As RenderMaterial)
      Call SetFromRdkMaterial(material)
    End Sub
    ''' <summary>
    ''' Rebuilds the DisplayMaterial the same way when one is present, leaving m_value Nothing
    ''' otherwise. It copies all three references, so the copy reports the same Type.
    ''' </summary>
    Public Sub New(other As GH_Material)
      If other.m_value IsNot Nothing Then
        m_value = New DisplayMaterial(other.m_value.Diffuse, other.m_value.Specular, Color.Black, other.m_value.Emission, other.m_value.Shine, other.m_value.Transparency)
      End If
      RdkMaterialId = other.RdkMaterialId
      RdkMaterialXml = other.RdkMaterialXml
      RdkMaterialRmtl = other.RdkMaterialRmtl
    End Sub
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateMaterial
    End Function
    Public Function DuplicateMaterial() As GH_Material
      Return New GH_Material(Me)
    End Function

    ''' <summary>
    ''' Transparency comes from the colour's alpha: A = 255 gives 0, A = 0 gives 1, and A = 128
    ''' gives 127/255 ≈ 0.498. Emission is the colour passed through GH_GraphicsUtil.ScaleColour
    ''' with a factor of 0.3.
    ''' </summary>
    Public Shared Function CreateStandardMaterial(colour As Drawing.Color) As DisplayMaterial
      Return New DisplayMaterial() With {.Diffuse = colour, .Specular = Color.White, .Emission = GH_GraphicsUtil.ScaleColour(colour, 0.3), .Shine = 0.5, .Transparency = CInt(255 - colour.A) / 255}
    End Function
    ''' <summary>
    ''' Uses the same recipe for a Rhino Material, except that the diffuse colour is forced to full
    ''' alpha, so transparency is carried only by the Transparency value.
    ''' </summary>
    Public Shared Function CreateRhinoMaterial(colour As Drawing.Color) As Material
      Return New Material() With {.DiffuseColor = Color.FromArgb(&HFF, colour), .SpecularColor = Color.White, .EmissionColor = GH_GraphicsUtil.ScaleColour(colour, 0.3), .Shine = 0.5, .Transparency = CInt(255 - colour.A) / 255}
    End Function

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If (m_value Is Nothing) Then Return False
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If (m_value Is Nothing) Then Return "Material has not been defined."
        Return String.Empty
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Material"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Display & Render Material"
      End Get
    End Property

    ''' <summary>
    ''' The order matters for file materials: SetFromRmtlFile stores both the path and its XML, and
    ''' the path test comes first, so such a material reports RmtlMaterial.
    ''' </summary>
    Public ReadOnly Property Type As MaterialType
      Get
        If (RdkMaterialId <> Guid.Empty) Then Return GH_Material.MaterialType.RhinoMaterial
        If (Not String.IsNullOrWhiteSpace(RdkMaterialRmtl)) Then Return GH_Material.MaterialType.RmtlMaterial
        If (Not String.IsNullOrWhiteSpace(RdkMaterialXml)) Then Return GH_Material.MaterialType.XmlMaterial
        Return GH_Material.MaterialType.Shader
      End Get
    End Property

    ''' <summary>
    ''' An empty ID and blank strings mean no reference. Each SetFrom helper overwrites all three
    ''' together on success.
    ''' </summary>
    Public Property RdkMaterialId As Guid
    Public Property RdkMaterialXml As String
    Public Property RdkMaterialRmtl As String

    ''' <summary>
    ''' Referenced materials are looked up by ID in the active document to show their name. XML
    ''' materials are deserialized only to read the name and are disposed right afterwards.
    ''' </summary>
    Public Overrides Function ToString() As String
      Select Case Me.Type
        Case GH_Material.MaterialType.Shader
          If (m_value Is Nothing) Then Return "Null Material"
          Return "Display Material"
        Case GH_Material.MaterialType.RhinoMaterial
          Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
          If doc Is Nothing Then Return String.Format("Referenced Material ({0})", "<no document>")
          Dim content As RenderContent = RenderContent.FromId(doc, RdkMaterialId)
          If content IsNot Nothing Then Return String.Format("Referenced Material ({0})", content.Name)
          Return String.Format("Referenced Material ({0})", "<not found>")
        Case GH_Material.MaterialType.RmtlMaterial
          Return String.Format("File Material ({0})", IO.Path.GetFileName(RdkMaterialRmtl))
        Case GH_Material.MaterialType.XmlMaterial
          Dim content As RenderContent = RenderContent.FromXml(RdkMaterialXml, Nothing)
          If content Is Nothing Then Return String.Format("Xml Material ({0})", "<invalid>")
          Using content
            Return String.Format("Xml Material ({0})", content.Name)
          End Using
        Case Else
          Return "Unknown Material"
      End Select
    End Function

    Public Overrides Function ScriptVariable() As Object
      If (m_value Is Nothing) Then Return Nothing
      Return New Rhino.Display.DisplayMaterial(m_value)
    End Function

    ''' <summary>
    ''' Tries, in order, a Guid, a material name in the active document, content XML, an .rmtl path
    ''' and finally a colour. Each SetFrom helper returns before changing any state when it fails,
    ''' so every attempt starts from the unchanged material.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      If (source Is Nothing) Then Return False

      Dim guSrc As Guid
      If GH_Convert.ToGUID(source, guSrc, GH_Conversion.Primary) Then
        ' A Guid that names no render material in the active document does not end the cast; it
        ' falls through to the text and colour attempts.
        If String.IsNullOrWhiteSpace(SetFromRdkId(guSrc)) Then Return True
      End If

      'Attempt to set from string.
      Dim tsSrc As String = Nothing
      If GH_Convert.ToString(source, tsSrc, GH_Conversion.Primary) Then
        ' A Guid in text form was already tried as a Guid above, so it is never matched as a
        ' material name.
        If Guid.TryParse(tsSrc, guSrc) Then Return False
        If String.IsNullOrWhiteSpace(SetFromRdkName(tsSrc)) Then Return True
        If String.IsNullOrWhiteSpace(SetFromRdkXml(tsSrc)) Then Return True
        If String.IsNullOrWhiteSpace(SetFromRmtlFile(tsSrc)) Then Return True
      End If

      ' Attempt to convert to colour
      Dim clSrc As Drawing.Color = Drawing.Color.Transparent
      If GH_Convert.ToColor(source, clSrc, GH_Conversion.Both) Then
        Call SetFromColour(clSrc)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      ' The branches are tested in order, so a target of type Object receives the DisplayMaterial
      ' itself (possibly Nothing) rather than a RenderMaterial or an ID.
      If GetType(Q).IsAssignableFrom(GetType(DisplayMaterial)) Then
        Dim ghMatObj As System.Object = m_value
        target = DirectCast(ghMatObj, Q)
        Return True
      ElseIf GetType(Q).IsAssignableFrom(GetType(RenderMaterial)) Then
        ' RenderMaterial targets get the result of MaterialBestGuess, resolved anew on each cast.
        target = DirectCast(CObj(MaterialBestGuess()), Q)
        Return True
      ElseIf GetType(Q).IsAssignableFrom(GetType(Guid)) Then
        target = DirectCast(CObj(RdkMaterialId), Q)
        Return True
      Else
        ' For shaders, text targets get the diffuse colour's text. For every other kind they get
        ' the stored XML, or the literal '<no xml>'. GH_String targets below follow the same rule.
        If GetType(Q).IsAssignableFrom(GetType(String)) Then
          Select Case Type
            Case MaterialType.Shader
              target = DirectCast(CObj(m_value.Diffuse.ToString), Q)
            Case Else
              If (Not String.IsNullOrWhiteSpace(RdkMaterialXml)) Then
                target = DirectCast(CObj(RdkMaterialXml), Q)
              Else
                target = DirectCast(CObj("<no xml>"), Q)
              End If
          End Select
          Return True
        End If

        If GetType(Q).IsAssignableFrom(GetType(GH_String)) Then
          Select Case Type
            Case MaterialType.Shader
              target = DirectCast(CObj(New GH_String(m_value.Diffuse.ToString)), Q)
            Case Else
              If (Not String.IsNullOrWhiteSpace(RdkMaterialXml)) Then
                target = DirectCast(CObj(New GH_String(RdkMaterialXml)), Q)
              Else
                target = DirectCast(CObj(New GH_String("<no xml>")), Q)
              End If
          End Select
          Return True
        End If

        Return False
      End If
    End Function

    ''' <summary>
    ''' Each resolvable kind returns directly, while the Exit Select paths drop to the XML attempt
    ''' below. Anything still unresolved, including a Shader with no display material, ends as a
    ''' pink basic material.
    ''' </summary>
    Public Function MaterialBestGuess() As RenderMaterial
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc

      Select Case Me.Type
        Case GH_Material.MaterialType.Shader
          If (m_value IsNot Nothing) Then
            ' The transparent colour keeps the diffuse hue and saturation at full HSV value. For
            ' example, a diffuse of (128, 0, 0) gives (255, 0, 0).
            Dim btnHSV As Rhino.Display.ColorHSV = New Rhino.Display.ColorHSV(m_value.Diffuse)
            btnHSV.V = 1.0 'HSV Value

            ' DisplayMaterial shine runs from 0 to 1, while Material shine runs up to
            ' Material.MaxShine, hence the scaling: a shine of 0.5 becomes half of MaxShine. The
            ' same 0..1 shine is also reused directly as reflectivity.
            Dim rsc As Material = New Material With {
              .DiffuseColor = m_value.Diffuse,
              .Shine = m_value.Shine * Material.MaxShine,
              .SpecularColor = m_value.Specular,
              .Reflectivity = m_value.Shine,
              .ReflectionColor = Color.White, 'Set to White
              .Transparency = m_value.Transparency,
              .TransparentColor = CType(btnHSV, Drawing.Color),
              .EmissionColor = m_value.Emission,
              .DisableLighting = False,
              .IndexOfRefraction = 1.52, 'Set to Glass - not sure how to extrapolate from SDK
              .AlphaTransparency = False,
              .FresnelReflections = True,
              .FresnelIndexOfRefraction = 1.52, 'Set to Glass -  not sure how to extrapolate from SDK
              .RefractionGlossiness = 0,
              .ReflectionGlossiness = 0
            }

            Dim tex As Texture
            ' Each texture slot is copied only when the display material carries a texture for it.
            tex = m_value.GetBitmapTexture(True)
            If (tex IsNot Nothing) Then rsc.SetBitmapTexture(tex)

            tex = m_value.GetTransparencyTexture(True)
            If (tex IsNot Nothing) Then rsc.SetTransparencyTexture(tex)

            tex = m_value.GetBumpTexture(True)
            If (tex IsNot Nothing) Then rsc.SetBumpTexture(tex)

            tex = m_value.GetEnvironmentTexture(True)
            If (tex IsNot Nothing) Then rsc.SetEnvironmentTexture(tex)

            Return RenderMaterial.FromMaterial(rsc, Nothing)
          End If

        Case GH_Material.MaterialType.RhinoMaterial
          If (doc Is Nothing) Then Exit Select '-> Xml option.
          Dim content As RenderContent = RenderContent.FromId(doc, RdkMaterialId)
          If (content Is Nothing) Then Exit Select '-> Xml option.
          Dim mat As RenderMaterial = TryCast(content, Rhino.Render.RenderMaterial)
          If (mat Is Nothing) Then Exit Select '-> Xml option.
          Return mat

        Case GH_Material.MaterialType.RmtlMaterial
          If Not File.Exists(RdkMaterialRmtl) Then Exit Select 'Not found. --> Xml option.
          ' The loaded file content is associated with the active document (possibly Nothing)
          ' before it is returned.
          Dim content As RenderContent = RenderContent.LoadFromFile(RdkMaterialRmtl)
          If (content Is Nothing) Then Exit Select '-> Xml option.
          content.DocumentAssoc = doc
          Dim mat As RenderMaterial = TryCast(content, Rhino.Render.RenderMaterial)
          If (mat Is Nothing) Then Exit Select '-> Xml option.
          Return mat

      End Select

      'Xml option, also used when a referenced or file material cannot be resolved.
      If Me.Type <> GH_Material.MaterialType.Shader Then
        Dim content As RenderContent = RenderContent.FromXml(RdkMaterialXml, doc)
        If content IsNot Nothing Then
          content.DocumentAssoc = doc
          Dim mat As RenderMaterial = TryCast(content, Rhino.Render.RenderMaterial)
          If mat IsNot Nothing Then Return mat
        End If
      End If

      Return RenderMaterial.CreateBasicMaterial(New Material With {.DiffuseColor = Drawing.Color.DeepPink, .EmissionColor = Drawing.Color.DarkMagenta}, doc)
    End Function

    Private Sub SetFromColour(col As Drawing.Color)
      Me.m_value = CreateStandardMaterial(col)
      Me.RdkMaterialId = Guid.Empty
      Me.RdkMaterialXml = Nothing
      Me.RdkMaterialRmtl = Nothing
    End Sub
    ''' <summary>
    ''' Returns the SetFromRdkId result for the first match. The exact-case pass covers all
    ''' materials before the case-insensitive pass, so with both 'Glass' and 'glass' present, the
    ''' input 'glass' picks 'glass' even if 'Glass' comes first.
    ''' </summary>
    Private Function SetFromRdkName(name As String) As String
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return "No active document."

      'Search for all relevant (material) content items in the active document.
      '  --> Attempt direct comparison first.
      For Each mat As RenderMaterial In doc.RenderMaterials
        If (String.Equals(mat.Name, name, StringComparison.Ordinal)) Then Return Me.SetFromRdkId(mat.Id)
      Next

      '  --> Attempt case-independent comparison.
      For Each mat As RenderMaterial In doc.RenderMaterials
        If (String.Equals(mat.Name, name, StringComparison.OrdinalIgnoreCase)) Then Return Me.SetFromRdkId(mat.Id)
      Next

      Return "Active document does not have a material by that name."
    End Function
    ''' <summary>
    ''' Keeps the ID and also the XML of a detached copy, with DocumentAssoc cleared before reading
    ''' Xml. MaterialBestGuess can then rebuild the material from that XML when the ID is not found
    ''' in the current document. The display material is built with texture generation skipped.
    ''' </summary>
    Private Function SetFromRdkId(id As Guid) As String
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return "No active document."

      Dim cnt As RenderContent = RenderContent.FromId(doc, id)
      If cnt Is Nothing Then Return "Active document does not recognise the given ID."

      Dim mat As RenderMaterial = TryCast(cnt, RenderMaterial)
      If mat Is Nothing Then Return "Id does not represent a render material."

      Me.RdkMaterialId = id
      Using cpy As RenderContent = mat.MakeCopy
        cpy.DocumentAssoc = Nothing
        Me.RdkMaterialXml = cpy.Xml
      End Using
      Me.RdkMaterialRmtl = Nothing

      Me.m_value = New DisplayMaterial(mat.ToMaterial(RenderTexture.TextureGeneration.Skip))
      Return Nothing
    End Function
    ''' <summary>
    ''' Stores the XML exactly as given, not re-serialized. The deserialized content is tied to the
    ''' active document only to build the display material, and it is disposed afterwards.
    ''' </summary>
    Private Function SetFromRdkXml(xml As String) As String
      Using cnt As RenderContent = RenderContent.FromXml(xml, Nothing)
        If (cnt Is Nothing) Then Return "Xml cannot be deserialized."

        Dim mat As RenderMaterial = TryCast(cnt, RenderMaterial)
        If (mat Is Nothing) Then Return "Xml does not represent a render material."

        Me.RdkMaterialId = Guid.Empty
        Me.RdkMaterialRmtl = Nothing
        Me.RdkMaterialXml = xml
        mat.DocumentAssoc = Instances.ActiveRhinoDoc

        Me.m_value = New DisplayMaterial(mat.ToMaterial(RenderTexture.TextureGeneration.Skip))
      End Using

      Return Nothing
    End Function
    ''' <summary>
    ''' Null is rejected with an exception rather than a message. The XML is taken from a copy while
    ''' it is detached from any document. The ID stays empty, so a material built this way reports
    ''' XmlMaterial whenever its XML is non-blank.
    ''' </summary>
    Private Function SetFromRdkMaterial(material As RenderMaterial) As String
      If (material Is Nothing) Then Throw New ArgumentNullException("material")
      Using cpy As RenderContent = material.MakeCopy
        Me.RdkMaterialId = Guid.Empty
        Me.RdkMaterialRmtl = Nothing

        cpy.DocumentAssoc = Nothing
        Me.RdkMaterialXml = cpy.Xml
        cpy.DocumentAssoc = Instances.ActiveRhinoDoc

        Me.m_value = New DisplayMaterial(material.ToMaterial(RenderTexture.TextureGeneration.Skip))
      End Using

      Return Nothing
    End Function
    ''' <summary>
    ''' Accepts only an existing file with an .rmtl extension in any letter case. Both the path and
    ''' the file content's XML are stored, so Type reports RmtlMaterial and the XML remains as the
    ''' fallback in MaterialBestGuess if the file cannot be loaded.
    ''' </summary>
    Private Function SetFromRmtlFile(fileName As String) As String
      If Not File.Exists(fileName) Then Return "File does not exist."
      If Not Path.GetExtension(fileName).Equals(".rmtl", StringComparison.OrdinalIgnoreCase) Then Return "File is not an RMTL file."

      Using cnt As RenderContent = RenderContent.LoadFromFile(fileName)
        If (cnt Is Nothing) Then Return "File does not represent a valid render content."
        Dim mat As RenderMaterial = TryCast(cnt, RenderMaterial)
        If (mat Is Nothing) Then Return "File does not represent a valid material."

        Me.RdkMaterialId = Guid.Empty
        Me.RdkMaterialRmtl = fileName
        Me.RdkMaterialXml = cnt.Xml
        mat.DocumentAssoc = Instances.ActiveRhinoDoc

        Me.m_value = New DisplayMaterial(mat.ToMaterial(RenderTexture.TextureGeneration.Skip))
      End Using

      Return Nothing
    End Function

#End Region

#Region " Serialization "

    ''' <summary>
    ''' The display channels are written only when a display material exists, and each reference
    ''' only when it is set, so Read can treat a missing key as an absent value.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      If (m_value IsNot Nothing) Then
        writer.SetDouble("shine", Me.Value.Shine)
        writer.SetDrawingColor("diffuse", Me.Value.Diffuse)
        writer.SetDrawingColor("emission", Me.Value.Emission)
        writer.SetDrawingColor("specular", Me.Value.Specular)
        writer.SetDouble("transparency", Me.Value.Transparency)
      End If

      If (RdkMaterialId <> Guid.Empty) Then writer.SetGuid("rdk_id", RdkMaterialId)
      If (Not String.IsNullOrWhiteSpace(RdkMaterialXml)) Then writer.SetString("rdk_xml", RdkMaterialXml)
      If (Not String.IsNullOrWhiteSpace(RdkMaterialRmtl)) Then writer.SetString("rdk_rmtl", RdkMaterialRmtl)

      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Me.m_value = Nothing
      ' The presence of 'diffuse' stands for the whole channel group, since Write emits the five
      ' values together; the other four are read without an existence check.
      If reader.ItemExists("diffuse") Then
        Me.m_value = New DisplayMaterial
        Me.m_value.Shine = reader.GetDouble("shine")
        Me.m_value.Diffuse = reader.GetDrawingColor("diffuse")
        Me.m_value.Emission = reader.GetDrawingColor("emission")
        Me.m_value.Specular = reader.GetDrawingColor("specular")
        Me.m_value.Transparency = reader.GetDouble("transparency")
      End If

      ' The references are reset first, so any key absent from the archive leaves that reference
      ' cleared rather than carried over from this instance's earlier state.
      Me.RdkMaterialId = Guid.Empty
      Me.RdkMaterialXml = Nothing
      Me.RdkMaterialRmtl = Nothing
      If (reader.ItemExists("rdk_id")) Then Me.RdkMaterialId = reader.GetGuid("rdk_id")
      If (reader.ItemExists("rdk_xml")) Then Me.RdkMaterialXml = reader.GetString("rdk_xml")
      If (reader.ItemExists("rdk_rmtl")) Then Me.RdkMaterialRmtl = reader.GetString("rdk_rmtl")

      Return True
    End Function

#End Region

#Region "Enumerate"
    Public Enum MaterialType
      Shader = 0
      RhinoMaterial = 1
      XmlMaterial = 2
      RmtlMaterial = 3
    End Enum
#End Region

  End Class

End Namespace
