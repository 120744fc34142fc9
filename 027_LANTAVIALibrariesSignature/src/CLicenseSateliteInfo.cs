/*
 * Describes a license satellite by passing the fixed namespace "License" to each of the three base
 * constructors, which differ only in whether the satellite is found by assembly and class name, by
 * assembly alone, or by type.
 */
using System;
using System.Reflection;
using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.Signature
{
	/// <summary>
	/// Summary description for CLicenseSateliteInfo.
	/// </summary>
	public class CLicenseSateliteInfo : CSateliteInfo
	{
    private const string cNamespace = "License";

    public CLicenseSateliteInfo(Assembly assembly, string className, string sateliteVersion)
      : base(assembly, className, cNamespace, sateliteVersion)
		{
    }

    public CLicenseSateliteInfo(Assembly assembly, string sateliteVersion)
      : base(assembly, cNamespace, sateliteVersion)
		{
    }

    public CLicenseSateliteInfo(Type type, string sateliteVersion)
      : base(type, cNamespace, sateliteVersion)
		{
    }
  }
}
