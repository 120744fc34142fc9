using System.Windows.Forms;

namespace RENLENIX.PrivateFunction.Trending.Trend
{
	/// <summary>
	/// Summary description for CContextMenu.
	/// </summary>
	public class CContextMenu: ContextMenu
	{
	
		public CContextMenu()		
		{

			this.MenuItems.Add("Binär Ein");			
		}

	}
}
