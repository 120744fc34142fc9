namespace LANTAVIA.Libraries.VirtDatabase
{
	/// <summary>
	/// Selects the rows that satisfy one of two conditions. An empty part is left out.
	/// </summary>
	public class CSelectOr : CSelectJunction
	{
		/// <summary>
		/// Initializes the disjunction of two conditions: TRUE decides.
		/// </summary>
		public CSelectOr(
			CSelectCondition aCondition1,
			CSelectCondition aCondition2
			) : base(aCondition1, aCondition2, true)
		{
		}
	}
}
