// Stand-in for the host's comparison within a tolerance.
namespace Rhino
{
  public interface IEpsilonComparable<in T>
  {
    bool EpsilonEquals(T other, double epsilon);
  }
}
