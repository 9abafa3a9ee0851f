Imports System.Drawing
Imports System.Linq

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Params


  ''' <summary>
  ''' Represents an attribute key parameter.
  ''' </summary>
  Public NotInheritable Class Param_ModelAttributeKey
    Inherits GH_PersistentParam(Of GH_String)

    #Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the Param_ModelAttributeKey class.
    ''' </summary>
    Public Sub New()
      ' Registered under Params > Revit and hidden from the toolbar.
      MyBase.New("Attribute key", "AK" , "Contains a collection of Attribute key Values" , "Params" , "Revit")
    End Sub


    ''' <summary>
    ''' Gets the unique ID for this parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("bc984576-74c3-43ab-9a50-8659199b618f")
      End Get
    End Property

    ''' <summary>
    ''' Gets the exposure of this parameter in the UI.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property


    ''' <summary>
    ''' Gets the icon of this parameter.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.AttributeKey
      End Get
    End Property

    Public Overrides Sub AddedToDocument(document As GH_Document)
      MyBase.AddedToDocument(document)
      ' Takes the document's Tag only when it is a String; anything else leaves Nothing, which
      ' StateTags treats as no tags.
      Me.BaseProperty = TryCast(document.Tag, String)
    End Sub

    ''' <summary>
    ''' Casts the volatile data of a particular index to this instance's data type.
    ''' </summary>
    ''' <param name="data">Data to cast to this instance's type.</param>
    Protected Overrides Function PreferredCast(data As Object) As GH_String
      ' Ignores data and always returns an empty GH_String.
      Return New GH_String
    End Function

    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String
    End Function

#End Region


    ''' <summary>
    ''' Gets the tags that describe the state of this parameter including all paths and values.
    ''' </summary>
    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        ' Without a BaseProperty this returns the shared empty list; otherwise it returns a new
        ' list with nothing in it.
        If Me.BaseProperty Is Nothing Then
          Return GH_StateTagList.Empty
        End If

        Dim tags = New GH_StateTagList
        Return tags
      End Get
    End Property


    Public Property BaseProperty As String

    #Region "Menu Items"

    #Region "Value Harvesters"

    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()
    End Sub

    #End Region

    #End Region


    #Region "I/O"

    ''' <summary>
    ''' Reads this object from a data IO interface.
    ''' </summary>
    ''' <param name="reader">The reader use during deserialization.</param>
    ''' <returns>True on success or False on failure.</returns>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Only the base state is read; BaseProperty comes from the document instead.
      If Not MyBase.Read(reader) Then
        Return False
      End If


      Return True
    End Function

    ''' <summary>
    ''' Writes this object to a data IO interface.
    ''' </summary>
    ''' <param name="writer">The writer to use during serialization.</param>
    ''' <returns>True on success or False on failure.</returns>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      If Not MyBase.Write(writer) Then
        Return False
      End If


      Return True
    End Function

    #End Region

    #Region "UI methods"

    ''' <summary>
    ''' Provides special menu items to distinguish between persistent data state and network state
    ''' </summary>
    ''' <param name="menu">Menu to place the actions in.</param>
    Protected Overrides Sub Menu_AppendDestroyPersistent(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      MyBase.Menu_AppendDestroyPersistent(menu)
    End Sub

    ''' <summary>
    ''' Appends the 'Set one Attribute key' prompt to the existing menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As System.Windows.Forms.ToolStripDropDown)

      ' Adds the prompt item without a handler of its own.
      Menu_AppendGenericCallback(menu, "Set Attribute key ")
    End Sub

    ''' <summary>
    ''' Appends the 'Set multiple Attribute keys' prompt to the existing menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As System.Windows.Forms.ToolStripDropDown)


      Menu_AppendGenericCallback(menu, "Set multiple Attribute keys")
    End Sub

    ''' <summary>
    ''' Appends the remaining menu items to the existing menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As System.Windows.Forms.ToolStripDropDown)


      ' The separator goes before the base collection items.
      Menu_AppendSeparator(menu)

      MyBase.Menu_AppendManageCollection(menu)
    End Sub


    Protected Overrides Sub Menu_AppendInternaliseData(ByVal menu As System.Windows.Forms.ToolStripDropDown)


      MyBase.Menu_AppendInternaliseData(menu)
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult

      ' Prompts always cancel, so keys cannot be entered by prompting.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_String)) As GH_GetterResult

      Return GH_GetterResult.cancel
    End Function


    #End Region
  End Class
End Namespace
