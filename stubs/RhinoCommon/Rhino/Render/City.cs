// Stand-in for the host's list of cities for the sun: name, latitude, longitude (degrees east) and time zone.
using System;

namespace Rhino.Render
{
  public class City
  {
    /// <summary>
    /// This stub lists only these 33 cities, each with a fixed standard-time offset in hours (5.5
    /// for Mumbai), so Cities() and CityAt give far fewer entries than Rhino's own much longer city
    /// list.
    /// </summary>
    static readonly City[] s_cities =
    {
      new City("Amsterdam", 52.37, 4.90, 1), new City("Athens", 37.98, 23.73, 2), new City("Auckland", -36.85, 174.76, 12),
      new City("Barcelona", 41.39, 2.17, 1), new City("Beijing", 39.90, 116.40, 8), new City("Berlin", 52.52, 13.40, 1),
      new City("Buenos Aires", -34.60, -58.38, -3), new City("Cairo", 30.04, 31.24, 2), new City("Cape Town", -33.92, 18.42, 2),
      new City("Chicago", 41.88, -87.63, -6), new City("Dubai", 25.20, 55.27, 4), new City("Hong Kong", 22.32, 114.17, 8),
      new City("Istanbul", 41.01, 28.98, 3), new City("London", 51.51, -0.13, 0), new City("Los Angeles", 34.05, -118.24, -8),
      new City("Madrid", 40.42, -3.70, 1), new City("Mexico City", 19.43, -99.13, -6), new City("Moscow", 55.76, 37.62, 3),
      new City("Mumbai", 19.08, 72.88, 5.5), new City("New York", 40.71, -74.01, -5), new City("Paris", 48.86, 2.35, 1),
      new City("Rome", 41.90, 12.50, 1), new City("San Francisco", 37.77, -122.42, -8), new City("Sao Paulo", -23.55, -46.63, -3),
      new City("Seattle", 47.61, -122.33, -8), new City("Seoul", 37.57, 126.98, 9), new City("Singapore", 1.35, 103.82, 8),
      new City("Stockholm", 59.33, 18.07, 1), new City("Sydney", -33.87, 151.21, 10), new City("Tokyo", 35.68, 139.69, 9),
      new City("Toronto", 43.65, -79.38, -5), new City("Vienna", 48.21, 16.37, 1), new City("Zurich", 47.38, 8.54, 1),
    };

    City(string name, double latitude, double longitude, double timeZone) { Name = name; Latitude = latitude; Longitude = longitude; TimeZone = timeZone; }

    public string Name { get; }
    public double Latitude { get; }
    public double Longitude { get; }
    public double TimeZone { get; }
    public static int Cities() { return s_cities.Length; }
    public static City CityAt(int index) { return index >= 0 && index < s_cities.Length ? s_cities[index] : null; }
    public override string ToString() { return Name; }
  }
}
