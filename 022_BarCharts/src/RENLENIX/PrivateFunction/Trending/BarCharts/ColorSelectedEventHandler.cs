/*
 * Defines the handler signature taking a sender and ColorSelectedEventArgs, returning nothing.
 */
namespace RENLENIX.PrivateFunction.Trending.BarCharts;

public delegate void ColorSelectedEventHandler(object sender, ColorSelectedEventArgs e);
