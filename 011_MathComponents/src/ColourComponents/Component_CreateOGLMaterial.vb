' Builds an OpenGL display material from diffuse, specular and emissive colours, a transparency
' amount and an integer shine value. SolveInstance reads all five inputs and rescales shine from
' 0–100 to a gloss between 0 and 1. It passes these values to a Rhino DisplayMaterial, with the
' ambient colour fixed to black, and wraps the result in a GH_Material for the shader output.
Imports Grasshopper.Kernel
Imports Grasshopper.kernel.Types
Imports Rhino.Geometry
Imports Rhino.Display

Namespace ColourComponents

Public Class Component_CreateOGLMaterial
    Inherits GH_Component

#Region "Constructors"

    Public Sub New()
        MyBase.New("Create Material", "Material", _
         "Create an OpenGL material.", _
         "Vector", _
         "Colour")

    End Sub

#End Region

#Region "MSC Inherited Methods"

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        ' These defaults apply when inputs are left unconnected: hot pink diffuse, white specular,
        ' black emission, no transparency and no shine.
        pManager.Register_ColourParam("Diffuse", "Kd", "Colour of the diffuse channel", Drawing.Color.HotPink)
        pManager.Register_ColourParam("Specular", "Ks", "Colour of the specular highlight", Drawing.Color.White)
        pManager.Register_ColourParam("Emission", "Ke", "Emissive colour of the material", Drawing.Color.Black)
        pManager.Register_DoubleParam("Transparency", "T", _
 "Amount of transparency (0.0 = opaque, 1.0 = transparent", 0.0)
        ' Shine is registered as an integer, so the gloss that reaches the material always moves
        ' in steps of 0.01.
        pManager.Register_IntegerParam("Shine", "S", _
 "Amount of shinyness (0 = none, 1 = low shine, 100 = max shine", 0)

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.RegisterParam(New Grasshopper.Kernel.Parameters.Param_OGLShader, _
        "Material", "M", "Resulting material")

    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Some variables for input colours...
        Dim colDiff As System.Drawing.Color = System.Drawing.Color.Gray
        Dim colSpec As System.Drawing.Color = System.Drawing.Color.White
        Dim colEmis As System.Drawing.Color = System.Drawing.Color.Black
        Dim Trans As Double = 0.0
        Dim Gloss As Double = 0.0
        Dim IntGloss As Integer = 0

        'Recover the input values from the Grasshopper Input...
        If Not DA.GetData(0, colDiff) Then Return
        If Not DA.GetData(1, colSpec) Then Return
        If Not DA.GetData(2, colEmis) Then Return
        ' Transparency is passed to DisplayMaterial as received; only the shine value is limited
        ' in this method.
        If Not DA.GetData(3, Trans) Then Return
        If Not DA.GetData(4, IntGloss) Then Return

        'Re-map the Gloss to [0,1]
        Gloss = IntGloss / 100.0

        ' Dividing by 100.0 maps shine values from 0 to 100 onto 0 to 1, so shine 50 gives 0.5.
        ' Values outside that range are clamped: 150 becomes 1.0 and -20 becomes 0.0.
        If Gloss < 0.0 Then Gloss = 0.0
        If Gloss > 1.0 Then Gloss = 1.0

        'make DisplayMaterial
        Dim dispMat As DisplayMaterial = New DisplayMaterial( _
        colDiff, colSpec, System.Drawing.Color.Black, colEmis, Gloss, Trans)

        'make GhMaterial
        Dim mat As GH_Material = New GH_Material(dispMat)

        'Output the material...
        DA.SetData(0, mat)

    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            ' This GUID identifies the component in saved definitions and must stay unchanged.
            Return New Guid("{76975309-75A6-446a-AFED-F8653720A9F2}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_CreateOGLShader
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

#End Region

End Class

End Namespace
