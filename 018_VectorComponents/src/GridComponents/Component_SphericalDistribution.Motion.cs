/*
 * Pairs A and B index by index into a new array, passing each new entry to Mul with dampen.
 */
namespace VectorComponents.GridComponents
{
    public partial class Component_SphericalDistribution
    {
        private P[] Motion(P[] A, P[] B, double dampen)
        {
            P[] velocity = new P[A.Length];
            // B needs at least A.Length entries, or indexing it throws; an empty A gives an empty
            // array.
            for (int i = 0; i <= A.Length - 1; i++)
            {
                velocity[i] = new P(A[i], B[i]);
                velocity[i].Mul(dampen);
            }
            return velocity;
        }
    }
}
