/*
 * Plain settable data for a device: identifiers, name, language, operating system details,
 * top-level executable and processor count.
 */
using Newtonsoft.Json;
using System;

namespace TelteRa.CloudZoo
{
  public class Device
  {
    public Guid Id { get; set; }
    public Guid UserDeviceId { get; set; }
    public string Name { get; set; }
    public string LanguageId { get; set; }
    /// <summary>
    /// Json.NET writes Platform as its enum member name instead of a number, and null stays null.
    /// </summary>
    [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
    public PlatformID? Platform { get; set; }
    public string OSInstallationType { get; set; }
    public string OSName { get; set; }
    public string OSVersion { get; set; }
    public string TopLevelExecutable { get; set; }
    public Version TopLevelExecutableVersion { get; set; }
    public int ProcessorCount { get; set; }
  }
}
