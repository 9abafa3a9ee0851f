/*
 * Copies an exception's details, its Data entries and, recursively, its inner exceptions into
 * plain settable properties, so the details outlive the exception object and can be written out
 * with Json.NET.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace TelteRa.CloudZoo
{
  public class ExceptionInfo
  {
    /// <summary>
    /// Recursion runs through the public constructor on the inner exception, so a chain of three
    /// exceptions builds three linked instances.
    /// </summary>
    void _RecursivelyConstructExceptionInfo(Exception exception)
    {
      Type = exception.GetType();
      TargetSite = exception.TargetSite?.ToString();
      Source = exception.Source;
      HelpLink = exception.HelpLink;
      StackTrace = exception.StackTrace;
      Message = exception.Message;
      HResult = exception.HResult;

      foreach (var key in exception.Data.Keys)
      {
        Data[key] = exception.Data[key];
      }

      if (exception.InnerException != null)
      {
        InnerExceptionInfo = new ExceptionInfo(exception.InnerException);
      }
    }

    /// <summary>
    /// A null exception leaves every property at its default, with Data as an empty dictionary.
    /// </summary>
    public ExceptionInfo(Exception exception)
    {
      if (exception != null)
      {
        _RecursivelyConstructExceptionInfo(exception);
      }
    }

    public Type Type { get; set; }

    public string TargetSite { get; set; }

    public string Source { get; set; }

    public string HelpLink { get; set; }

    public string StackTrace { get; set; }

    public virtual string Message { get; set; }

    public int HResult { get; set; }

    /// <summary>
    /// Json.NET skips this property, so serialized output holds only the outermost exception's
    /// fields.
    /// </summary>
    [JsonIgnore]
    public ExceptionInfo InnerExceptionInfo { get; set; }

    public Dictionary<object, object> Data { get; set; } = new Dictionary<object, object>();
  }
}
