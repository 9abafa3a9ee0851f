// Stand-in for the older host API's read-only 4x4 transform.
namespace RMA.OpenNURBS
{
  public interface IOnXform
  {
    [System.Runtime.CompilerServices.IndexerName("m_xform")]
    double this[int row, int column] { get; }
    bool IsIdentity();
  }
}
