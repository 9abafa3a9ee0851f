/*
 * Distinguishes the two byte orders, with Big taking the implicit value 0 and Little the value 1.
 */
namespace IOComponents.ShapeFile
{
  internal enum EndianOrder
  {
    Big,
    Little
  }
}
