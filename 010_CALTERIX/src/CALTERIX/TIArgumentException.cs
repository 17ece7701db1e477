using System;
using System.Web;
using System.Windows.Forms;
using Microsoft.CSharp;
using Microsoft.VisualBasic;

namespace CALTERIX

{
/// <summary>Generic argument exception</summary>
public class TIArgumentException : ArgumentException
	{
	/// <summary>Constructor</summary>
	public TIArgumentException(string msg) : base(msg) {}

	/// <summary>Constructor with .NET string formatting</summary>
	public TIArgumentException(string format, params object[] args) : base(StringUtils.Format(format, args)) {}

	/// <summary>Constructor with other exception wrappping</summary>
	public TIArgumentException(string msg, Exception inner_exception) : base(msg, inner_exception) {}

	/// <summary>Constructor with other exception wrappping (reverse parameter order)</summary>
	public TIArgumentException(Exception inner_exception, string msg) : base(msg, inner_exception) {}

	/// <summary>Constructor with other exception wrappping and .NET string formatting</summary>
	public TIArgumentException(Exception inner_exception, string format, params object[] args) : base(StringUtils.Format(format, args), inner_exception) {}
	}

/// <summary>A wrapped exception intended for things like internal assertions that don't happen</summary>
public class NeverException : System.Exception
	{
	public NeverException()
		{}
	}
}
