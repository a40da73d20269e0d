/*
 * An exception type with only the three standard constructors and no extra data.
 */
using System;

namespace FoxCentral.Web.Exceptions
{
  public class RpaUserConflictException : Exception
  {
    public RpaUserConflictException()
    { }

    public RpaUserConflictException(string message) : base(message)
    { }

    public RpaUserConflictException(string message, Exception innerException) : base(message, innerException)
    { }
  }
}
