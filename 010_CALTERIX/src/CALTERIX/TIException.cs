/*
 * Exception type whose constructors take a plain message or a format string with arguments,
 * optionally wrapping an inner exception placed before or after the message.
 */
namespace CALTERIX
  {
  using System;

  public class TIException : Exception
    {
      public TIException(string msg) : base(msg) { }
      public TIException(string format, params object[] args) : base(StringUtils.Format(format, args)) { }
      public TIException(string msg, Exception inner_exception) : base(msg, inner_exception) { }
      public TIException(Exception inner_exception, string msg) : base(msg, inner_exception) { }
      /// <summary>
      /// Formats the message through StringUtils.Format before passing it to the base Exception
      /// along with the inner exception.
      /// </summary>
      public TIException(Exception inner_exception, string format, params object[] args) : base(StringUtils.Format(format, args), inner_exception) { }
    }
  }
