/*
 * Holds the fixed list of trend colors as an ArrayList of Color values, in the order the color
 * drop-down lays them out five per row. The list has 20 entries, with Gray at positions 7 and 14.
 * The TrendColor and Name properties work on a separate single color field and neither read nor
 * change the list.
 */
using System.Collections;
using System.Drawing;
namespace RENLENIX.PrivateFunction.Trending.Core
{
	/// summary description for CColorTable.
	public class CTrendColors:ArrayList
	{
		//-----------------------------------------------------------------------
		private Color m_Color;
		//-----------------------------------------------------------------------
		public CTrendColors()
		{
			// init base - array
			Add(System.Drawing.Color.Black);
			// Order matters: index n appears in row n / 5, column n % 5 of the drop-down grid.
			Add(System.Drawing.Color.Brown);
			Add(System.Drawing.Color.Olive);

			Add(System.Drawing.Color.DarkGreen);


			Add(System.Drawing.Color.DarkSlateBlue);
			Add(System.Drawing.Color.DarkBlue);

			Add(System.Drawing.Color.Indigo);

			Add(System.Drawing.Color.Gray);

			Add(System.Drawing.Color.DarkRed);

			Add(System.Drawing.Color.Orange);
			
			Add(System.Drawing.Color.GreenYellow);
			Add(System.Drawing.Color.Green);

			Add(System.Drawing.Color.Cyan);
			Add(System.Drawing.Color.Blue);
			Add(System.Drawing.Color.Gray);

			Add(System.Drawing.Color.Red);
		
			Add(System.Drawing.Color.OrangeRed);	
			Add(System.Drawing.Color.SeaGreen);

			Add(System.Drawing.Color.Turquoise);
			Add(System.Drawing.Color.HotPink);

		}
		//-----------------------------------------------------------------------
		public System.Drawing.Color TrendColor
		{
			get{return m_Color;}
			set{m_Color = value;}
		}
		//-----------------------------------------------------------------------
		public string Name
		{
			get{return m_Color.Name;}
		}
		//-----------------------------------------------------------------------
	}
}
