Imports GH_IO.Serialization

Imports Grasshopper.Display
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Undo

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms


Namespace Grasshopper.Kernel

  ''' <summary>
  ''' Provides a programmatic solving interface for the solution hierarchy. Objects that
  ''' can compute data in any way should implement IEH_ActiveObject.
  ''' IEH_ActiveObject provides the following methods for solving:
  ''' <list type="bullet">
  ''' <item>ClearData</item>
  ''' <item>CollectData</item>
  ''' <item>ComputeData</item>
  ''' <item>DependsOn</item>
  ''' </list>
  ''' </summary>
  Public Interface IEH_ActiveObject

    Inherits IEH_DefinitionObject

    ''' <summary>
    ''' Clear all temporary and volatile data.
    ''' </summary>
    Sub ClearData()

    ''' <summary>
    ''' Collect all required data and place the volatile info in the solution registers.
    ''' </summary>
    Sub CollectData()

    ''' <summary>
    ''' Perform all necessary changes to transform input data to output. This method is
    ''' called after CollectData.
    ''' </summary>
    Sub ComputeData()

    ''' <summary>
    ''' Create previews of important solution data.
    ''' </summary>
    Sub BakePreview(ByVal iConduit As EH_Conduit)

    ''' <summary>
    ''' Creates and bakes geometry into the Rhino document. This method can optionally
    ''' receive attributes, which it can apply to the geometry.
    ''' </summary>
    Sub BakeGeometry(ByVal iDoc As RMA.Rhino.MRhinoDoc, Optional ByVal obj_att As RMA.Rhino.IRhinoObjectAttributes = Nothing)

    ''' <summary>
    ''' Objects use the DependsOn method to determine if others depend directly on them for
    ''' Data.
    ''' </summary>
    ''' <param name="PotentialSource">Object to test dependency on.</param>
    ''' <returns>True if dependency was detected, false otherwise.</returns>
    Function DependsOn(ByVal PotentialSource As IEH_ActiveObject) As Boolean

    ''' <summary>
    ''' Fills a lookup table supplied by the caller, of type EH_UUID_Lut, instead of returning a new
    ''' one. This lets several objects add to one table.
    ''' </summary>
    Sub RegisterRemoteUUIDs(ByVal iList As EH_UUID_Lut)

#Region "Runtime Messaging"
    ''' <summary>
    ''' Clear all runtime messages from the object instance.
    ''' </summary>
    Sub ClearRuntimeMessages()

    ''' <summary>
    ''' Adds a new runtime message to the object.
    ''' </summary>
    ''' <param name="Type">Message Level.</param>
    ''' <param name="Message">Message text.</param>
    Sub AddRuntimeMessage(ByVal Type As EH_RuntimeMessageLevel, ByVal Message As String)
#End Region

  End Interface

End Namespace
