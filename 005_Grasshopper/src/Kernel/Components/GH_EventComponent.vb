Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Hidden test component with no parameters. Each document event shows a modal message before the
  ''' base handler runs.
  ''' </summary>
  Public Class GH_EventComponent
    Inherits GH_Component

    ''' <summary>
    ''' Passes name, nickname, description, category and subcategory to the base, so the component
    ''' is filed under Test &gt; Events.
    ''' </summary>
    Public Sub New()
      MyBase.New("Events", "Events", "Document event test component", "Test", "Events")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' A new Guid is built on each read, but it is always parsed from the same literal, so
        ' every instance reports one fixed type identity.
        Return New Guid("{1B55A8EB-A79B-4b85-A487-AA349A7D6EDF}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return Kernel.GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Icon_White_24x24
      End Get
    End Property

    ''' <summary>
    ''' Both registration methods add nothing, leaving the component with no inputs or outputs.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)

    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)

    End Sub

    ''' <summary>
    ''' With no parameters registered there is nothing to read or assign, so solving does no work.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

    End Sub

    Public Overrides Sub AddedToDocument(ByVal document As GH_Document)
      ' MessageBox.Show blocks until OK is clicked, so the base handler runs only after the dialog
      ' closes.
      MessageBox.Show("Component Added to Document", "Document Events", MessageBoxButtons.OK, MessageBoxIcon.Information)
      MyBase.AddedToDocument(document)
    End Sub
    Public Overrides Sub RemovedFromDocument(ByVal document As GH_Document)
      MessageBox.Show("Component Removed from Document", "Document Events", MessageBoxButtons.OK, MessageBoxIcon.Information)
      MyBase.RemovedFromDocument(document)
    End Sub
    Public Overrides Sub MovedBetweenDocuments(ByVal oldDocument As GH_Document, ByVal newDocument As GH_Document)
      MessageBox.Show("Component Moved between Documents", "Document Events", MessageBoxButtons.OK, MessageBoxIcon.Information)
      ' Both the old and the new document are forwarded unchanged to the base.
      MyBase.MovedBetweenDocuments(oldDocument, newDocument)
    End Sub
    Public Overrides Sub DocumentContextChanged(ByVal document As GH_Document, ByVal context As GH_DocumentContext)
      ' The context value is shown through its ToString text.
      MessageBox.Show("Document Context Changed: " + context.ToString, "Document Events", MessageBoxButtons.OK, MessageBoxIcon.Information)
      ' The base call comes last, after the dialog, as in the other three handlers.
      MyBase.DocumentContextChanged(document, context)
    End Sub
  End Class
End Namespace
