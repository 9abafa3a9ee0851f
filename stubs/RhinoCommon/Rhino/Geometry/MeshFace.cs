// Stand-in for the host's mesh face (triangle when C == D).
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct MeshFace : IEquatable<MeshFace>
  {
    public MeshFace(int a, int b, int c) { A = a; B = b; C = c; D = c; }
    public MeshFace(int a, int b, int c, int d) { A = a; B = b; C = c; D = d; }
    public int A { get; set; }
    public int B { get; set; }
    public int C { get; set; }
    public int D { get; set; }
    public int this[int index]
    {
      get { return index == 0 ? A : index == 1 ? B : index == 2 ? C : index == 3 ? D : throw new IndexOutOfRangeException(); }
      set { if (index == 0) A = value; else if (index == 1) B = value; else if (index == 2) C = value; else if (index == 3) D = value; else throw new IndexOutOfRangeException(); }
    }
    public bool IsTriangle => C == D;
    public bool IsQuad => C != D;
    public bool IsValid() { return A >= 0 && B >= 0 && C >= 0 && D >= 0 && A != B && B != C && C != A && (IsTriangle || (D != A && D != B)); }
    public bool IsValid(int vertexCount) { return IsValid() && A < vertexCount && B < vertexCount && C < vertexCount && D < vertexCount; }
    public MeshFace Flip() { return IsTriangle ? new MeshFace(A, C, B) : new MeshFace(A, D, C, B); }
    internal int[] Indices() { return IsTriangle ? new[] { A, B, C } : new[] { A, B, C, D }; }
    public static MeshFace Unset => new MeshFace(-1, -1, -1, -1);
    public bool Equals(MeshFace other) { return A == other.A && B == other.B && C == other.C && D == other.D; }
    public override bool Equals(object obj) { return obj is MeshFace f && Equals(f); }
    public override int GetHashCode() { return A ^ (B << 8) ^ (C << 16) ^ (D << 24); }
    public override string ToString() { return IsTriangle ? string.Format("T({0},{1},{2})", A, B, C) : string.Format("Q({0},{1},{2},{3})", A, B, C, D); }
  }
}
