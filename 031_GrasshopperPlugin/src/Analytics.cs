using System;
using Grasshopper;
using Grasshopper.Kernel;
using Rhino.Runtime;

/// <summary>
/// This is a static class containing all methods used to send out analytics for Grasshopper itself.
/// </summary>
public static class Analytics
{
    /// <summary>
    /// Uses Rhino's Analytics to log usage in Grasshopper.
    /// </summary>
    public static void Send(string Category, string Action, string Label, uint Value, DateTime cutoffDate)
    {
      // Strict comparison against local time: a cutoff equal to or earlier than now sends nothing.
      // DateTime.MaxValue can never be exceeded, so overloads passing it always send.
      if (cutoffDate > DateTime.Now)
      {
        // A new analytics object is built on every call; the platform string follows the host OS
        // and the channel string is "WIP" only for pre-release builds.
        var ra = new Rhino.Runtime.Analytics("YOUR_TRACKING_ID", "Rhino",
          HostUtils.RunningOnWindows ? "Windows" : "Mac", HostUtils.IsPreRelease ? "WIP" : "Release", "9.0.25217.12305");
        ra.Send(Category, Action, Label, Value);
      }
    }

    /// <summary>
    /// Uses Rhino's Analytics to log usage in Grasshopper.
    /// </summary>
    public static void Send(string Category, string Action, string Label, uint Value)
    {
      // Omitting the cutoff means no cutoff, via DateTime.MaxValue.
      Send(Category, Action, Label, Value, DateTime.MaxValue);
    }

    /// <summary>
    /// Send analytics for given category with default value parameters.
    /// </summary>
    public static void Send(string Category, string Action, string Label, DateTime cutoffDate)
    {
      // Overloads without a value count the event once (Value = 1).
      Send(Category, Action, Label, 1, cutoffDate);
    }

    /// <summary>
    /// Send analytics for given category with default value parameters.
    /// </summary>
    public static void Send(string Category, string Action, string Label)
    {
      Send(Category, Action, Label, 1, DateTime.MaxValue);
    }

    /// <summary>
    /// Send analytics for given category with default value parameters.
    /// </summary>
    public static void Send(string Category, string Action, DateTime cutoffDate)
    {
      // Overloads without a label pass null for it.
      Send(Category, Action, null, 1, cutoffDate);
    }

    /// <summary>
    /// Send analytics for given category with default value parameters.
    /// </summary>
    public static void Send(string Category, string Action)
    {
      Send(Category, Action, null, 1, DateTime.MaxValue);
    }

    /// <summary>
    /// Send analytics for given category with default value parameters.
    /// </summary>
    public static void Send(string Category, DateTime cutoffDate)
    {
      // Overloads without an action pass null for both action and label.
      Send(Category, null, null, 1, cutoffDate);
    }

    /// <summary>
    /// Send analytics for given category with default value parameters.
    /// </summary>
    public static void Send(string Category)
    {
      Send(Category, null, null, 1, DateTime.MaxValue);
    }
  }
