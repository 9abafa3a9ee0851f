// Stand-in for the older host API's read-only interval.
namespace RMA.OpenNURBS
{
  public interface IOnInterval
  {
    double Min();
    double Max();
    double Length();
    double ParameterAt(double normalizedParameter);
  }
}
