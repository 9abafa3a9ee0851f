// Stand-in for the package manager client's error answered by a package server (with its HTTP status).
using System;

namespace Yak
{
  public class ApiException : Exception
  {
    public ApiException(int statusCode, string message) : base(message) { StatusCode = statusCode; }
    /// <summary>The HTTP status the server answered, e.g. 404 for a package it does not have.</summary>
    public int StatusCode { get; }
  }
}
