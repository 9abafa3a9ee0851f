using Eto.Drawing;
using Rhino.FileIO;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands.Audit3dmFile
{
  /// <summary>
  /// A recursive structure that represents a collection of sub tranches.
  /// </summary>
  /// <typeparam name="T"></typeparam>
  public class Tranche<T>
  {
    /// <summary>
    /// The sizee to use when filling in the rectangles.
    /// </summary>
    public Double Size { get; set; }

    /// <summary>
    /// Elements that belong in this tranche.
    /// </summary>
    public IEnumerable<Element<T>> Elements { get; set; }

    /// <summary>
    /// Sub tranches.
    /// </summary>
    public IEnumerable<Tranche<T>> SubTranches { get; set; }
  }

  /// <summary>
  /// A result from a creation of a tranche; it has
  /// the elements that were selected and the elements
  /// that remain.
  /// </summary>
  /// <typeparam name="T"></typeparam>
  public class TrancheResult<T>
  {
    /// <summary>
    /// The elements that comprise this tranche.
    /// </summary>
    public IEnumerable<Element<T>> Elements { get; set; }

    /// <summary>
    /// The total size of the tranche.
    /// </summary>
    public Double ElementsSize { get; set; }

    /// <summary>
    /// Elements that still need to be arranged.
    /// </summary>
    public IEnumerable<Element<T>> RemainingElements { get; set; }
  }

  /// <summary>
  /// Screen placement of one tranche in integer pixel coordinates, with the Y axis running down
  /// from the upper left.
  /// </summary>
  public class TrancheRectangle<T>
  {
    /// <summary>
    /// The tranche this corresponds to.
    /// </summary>
    public Tranche<T> Tranche { get; set; }

    /// <summary>
    /// The X coordinate for the upper left corner.
    /// </summary>
    public int X { get; set; }

    /// <summary>
    /// The Y coordinat for the upper left corner.
    /// </summary>
    public int Y { get; set; }

    /// <summary>
    /// The width of the rectangle.
    /// </summary>
    public int Width { get; set; }

    /// <summary>
    /// The height of the rectangle. 
    /// </summary>
    public int Height { get; set; }

    /// <summary>
    /// Determined by the tranch's ancestors, this is used to tell visually what tranches belong together.
    /// </summary>
    public Color Color { get; set; }

    /// <summary>
    /// An id so that the rectangle can be distinguished from the other ones.
    /// </summary>
    public Guid Id { get; set; }
  }

  public class TrancheRecord
  {
    public Guid Id { get; set; }
  }
}
