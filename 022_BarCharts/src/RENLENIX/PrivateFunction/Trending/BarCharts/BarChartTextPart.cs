/*
 * Enumerates three text parts a bar chart can refer to: label, value and unit.
 */
namespace RENLENIX.PrivateFunction.Trending.BarCharts;

public enum BarChartTextPart
{
	Label,
	Value,
	Unit
}
