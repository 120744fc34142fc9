using System;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.VirtDatabase
{
	/// <summary>
	/// Selects the rows that satisfy both conditions. An empty part is left out.
	/// </summary>
	public class CSelectAnd : CSelectCondition
	{
		private CSelectCondition m_Condition1 = null;
		private CSelectCondition m_Condition2 = null;

		/// <summary>
		/// Initializes the conjunction of two conditions.
		/// </summary>
		public CSelectAnd(
			CSelectCondition aCondition1,
			CSelectCondition aCondition2
			)
		{
			m_Condition1 = aCondition1;
			m_Condition2 = aCondition2;
		}

		/// <summary>
		/// The conjunction is empty when both parts are.
		/// </summary>
		public override bool IsEmpty
		{
			get
			{
				return (IsEmptyCondition(m_Condition1) && IsEmptyCondition(m_Condition2));
			}
		}

		/// <summary>
		/// FALSE when a part is FALSE, otherwise NULL when a part is NULL (or both are empty),
		/// otherwise TRUE.
		/// </summary>
		public override CTriState Execute(
			ITableQuery aTable,
			int anRow
			)
		{
			if (IsEmpty)
				return CTriState.NULL;
			if (IsEmptyCondition(m_Condition1))
				return m_Condition2.Execute(aTable,anRow);
			if (IsEmptyCondition(m_Condition2))
				return m_Condition1.Execute(aTable,anRow);

			CTriState bResult1 = m_Condition1.Execute
				(aTable,anRow);
			if (bResult1.IsFalse)
				return CTriState.FALSE;

			CTriState bResult2 = m_Condition2.Execute
				(aTable,anRow);
			if (bResult2.IsFalse)
				return CTriState.FALSE;

			if (bResult1.IsNull || bResult2.IsNull)
				return CTriState.NULL;

			return CTriState.TRUE;
		}
	}
}
