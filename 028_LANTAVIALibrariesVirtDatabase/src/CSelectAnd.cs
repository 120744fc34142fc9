namespace LANTAVIA.Libraries.VirtDatabase
{
	/// <summary>
	/// Selects the rows that satisfy both conditions. An empty part is left out.
	/// </summary>
	public class CSelectAnd : CSelectJunction
	{
		/// <summary>
		/// Initializes the conjunction of two conditions: FALSE decides.
		/// </summary>
		public CSelectAnd(
			CSelectCondition aCondition1,
			CSelectCondition aCondition2
			) : base(aCondition1, aCondition2, false)
		{
		}
	}
}
