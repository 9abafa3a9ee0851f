// Stand-in for the older host API's geometry functions and constants.
namespace RMA.OpenNURBS
{
  public static class OnUtil
  {
    public const double On_UNSET_VALUE = -1.23432101234321e+308;
    public const double On_ZERO_TOLERANCE = 2.3283064365386963e-10;
    public const double On_SQRT_EPSILON = 1.490116119385000000e-8;
    public static On3dVector ON_CrossProduct(IOn3dVector a, IOn3dVector b)
    {
      return new On3dVector(a.y * b.z - a.z * b.y, a.z * b.x - a.x * b.z, a.x * b.y - a.y * b.x);
    }
    internal static global::Rhino.Geometry.Transform ToTransform(this IOnXform xform)
    {
      if (xform is OnXform x) return x.Value;
      var t = global::Rhino.Geometry.Transform.Identity;
      for (int r = 0; r < 4; r++) for (int c = 0; c < 4; c++) t[r, c] = xform[r, c];
      return t;
    }
    public static double ON_DotProduct(IOn3dVector a, IOn3dVector b) { return a.x * b.x + a.y * b.y + a.z * b.z; }
  }
}
