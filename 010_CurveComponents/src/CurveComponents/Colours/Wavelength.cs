/*
 * Wraps a positive integer wavelength in nanometres, converting implicitly to and from int,
 * reporting visibility against Colour's limits, naming its spectral band and ordering by value.
 */
namespace CurveComponents.Colours {
  public struct Wavelength : System.IComparable<Wavelength> {
    private readonly int _w;

    /// <summary>
    /// Zero or negative input throws ArgumentException, so any instance built here holds a value of
    /// at least 1.
    /// </summary>
    public Wavelength(int wavelength) {
      if (wavelength <= 0) {
        throw new System.ArgumentException("Wavelength must be a positive integer");
      }
      _w = wavelength;
    }
      
    /// <summary>
    /// Goes through the constructor, so assigning a non-positive int throws at the conversion.
    /// </summary>
    public static implicit operator Wavelength(int value) {
      return new Wavelength(value);
    }

    public static implicit operator int(Wavelength value) {
      return value.W;
    }

    public int W {
      get { return _w; }
    }

    /// <summary>
    /// Both limits are inclusive: a value equal to Colour.MinWavelength or Colour.MaxWavelength
    /// counts as visible.
    /// </summary>
    public bool IsVisible {
      get {
        if (_w < Colour.MinWavelength) { return false; }
        if (_w > Colour.MaxWavelength) { return false; }
        return true;
      }
    }

    public override string ToString() {
      string colour;

      // Each band's bound is exclusive and the first match wins: 495 fails "< 495" and is green,
      // so 500 gives "500nm (green)".
      if (_w < 10) { colour = "soft x-ray"; }
      else if (_w < 300) { colour = "ultraviolet"; }
      else if (_w < 380) { colour = "near ultraviolet"; }

      else if (_w < 450) { colour = "violet"; }
      else if (_w < 495) { colour = "blue"; }
      else if (_w < 570) { colour = "green"; }
      else if (_w < 590) { colour = "yellow"; }
      else if (_w < 620) { colour = "orange"; }
      else if (_w < 700) { colour = "red"; }

      else if (_w < 800) { colour = "near infrared"; }
      else if (_w < 1E+006) { colour = "infrared"; }
      else { colour = "microwave"; }

      return string.Format("{0}nm ({1})", _w, colour);
    }

    /// <summary>
    /// Explicit implementation, so callers reach it only through IComparable&lt;Wavelength&gt;,
    /// such as a default comparer during sorting.
    /// </summary>
    int System.IComparable<Wavelength>.CompareTo(Wavelength other) {
      return _w.CompareTo(other._w);
    }
  }
}
