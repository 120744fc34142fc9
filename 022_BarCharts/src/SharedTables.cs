/*
 * Exposes two static Hashtables to the assembly, each null until some code assigns it.
 */
using System.Collections;

internal class SharedTables
{
	internal static Hashtable PrimaryTable;

	internal static Hashtable SecondaryTable;
}
