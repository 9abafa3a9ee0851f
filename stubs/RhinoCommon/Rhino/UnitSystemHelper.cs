// Stand-in helper of the host's unit handling: meters per unit.
namespace Rhino
{
  internal static class UnitSystemHelper
  {
    public static double MetersPerUnit(UnitSystem u)
    {
      switch (u)
      {
        case UnitSystem.Angstroms: return 1e-10;
        case UnitSystem.Nanometers: return 1e-9;
        case UnitSystem.Microns: return 1e-6;
        case UnitSystem.Millimeters: return 1e-3;
        case UnitSystem.Centimeters: return 1e-2;
        case UnitSystem.Decimeters: return 1e-1;
        case UnitSystem.Meters: return 1.0;
        case UnitSystem.Dekameters: return 10.0;
        case UnitSystem.Hectometers: return 100.0;
        case UnitSystem.Kilometers: return 1000.0;
        case UnitSystem.Megameters: return 1e6;
        case UnitSystem.Gigameters: return 1e9;
        case UnitSystem.Microinches: return 2.54e-8;
        case UnitSystem.Mils: return 2.54e-5;
        case UnitSystem.Inches: return 0.0254;
        case UnitSystem.Feet: return 0.3048;
        case UnitSystem.Yards: return 0.9144;
        case UnitSystem.Miles: return 1609.344;
        case UnitSystem.PrinterPoints: return 0.0254 / 72.0;
        case UnitSystem.PrinterPicas: return 0.0254 / 6.0;
        case UnitSystem.NauticalMiles: return 1852.0;
        case UnitSystem.AstronomicalUnits: return 1.4959787e11;
        case UnitSystem.LightYears: return 9.4607304725808e15;
        case UnitSystem.Parsecs: return 3.08567758e16;
        default: return 1.0;
      }
    }
  }
}
