/*
 * Lists three color sort choices: by HSB, alphabetical, or none.
 */
namespace RENLENIX.PrivateFunction.Trending.BarCharts;

public enum ColorsSortOrder
{
	HSB,
	Alphabetical,
	None
}
