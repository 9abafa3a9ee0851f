// Stand-in for the host's view model of the mesh settings page: a copy of the meshing parameters it edits.
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Rhino.Geometry;

namespace Rhino.UI.Internal.MeshingUI
{
  public class MeshSettingsViewModel : INotifyPropertyChanged
  {
    /// <summary>The page for the document's meshing parameters; the last two numbers are kept as given (the stand-in page does not use them).</summary>
    public MeshSettingsViewModel(uint documentRuntimeSerialNumber, PageStyle pageStyle, MeshingParameters meshingParameters, int reserved1, int reserved2)
    {
      DocumentRuntimeSerialNumber = documentRuntimeSerialNumber;
      PageStyle = pageStyle;
      MeshingParameters = new MeshingParameters(meshingParameters ?? MeshingParameters.Default);
    }
    public uint DocumentRuntimeSerialNumber { get; }
    public PageStyle PageStyle { get; }
    /// <summary>The parameters as edited on the page.</summary>
    public MeshingParameters MeshingParameters { get; }
    public event PropertyChangedEventHandler PropertyChanged;
    void Raise([CallerMemberName] string name = null) { PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name)); }
    /// <summary>The density (grid amplification) of the parameters.</summary>
    public double Density
    {
      get { return MeshingParameters.GridAmplification; }
      set { if (MeshingParameters.GridAmplification == value) return; MeshingParameters.GridAmplification = value; Raise(); }
    }
    public double MinimumEdgeLength
    {
      get { return MeshingParameters.MinimumEdgeLength; }
      set { if (MeshingParameters.MinimumEdgeLength == value) return; MeshingParameters.MinimumEdgeLength = value; Raise(); }
    }
  }
}
