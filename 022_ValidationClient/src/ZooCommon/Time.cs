using System;

namespace ZooCommon
{
  /// <summary>The time licence checks use.</summary>
  public static class Time
  {
    /// <summary>The current time. No time server is asked here, so it is the computer's clock.</summary>
    public static DateTime NtpDateTimeNow() => DateTime.Now;
  }
}
