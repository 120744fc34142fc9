namespace RENLENIX.PrivateFunction.Trending.BarCharts;

using System;
using System.Drawing;

/// <summary>
/// The color that was selected.
/// </summary>
public class ColorSelectedEventArgs : EventArgs
{
	private readonly Color m_Color;

	public ColorSelectedEventArgs(Color aColor)
	{
		m_Color = aColor;
	}

	public Color Color
	{
		get { return m_Color; }
	}
}
