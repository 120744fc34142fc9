using System;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.VirtDatabase
{
	/// <summary>
	/// Two conditions joined so that one deciding result of a part decides the whole (FALSE for
	/// a conjunction, TRUE for a disjunction). An empty part is left out.
	/// </summary>
	public abstract class CSelectJunction : CSelectCondition
	{
		private CSelectCondition m_Condition1 = null;
		private CSelectCondition m_Condition2 = null;
		private CTriState m_Deciding = null;
		private CTriState m_Otherwise = null;

		protected CSelectJunction(
			CSelectCondition aCondition1,
			CSelectCondition aCondition2,
			bool abDeciding
			)
		{
			m_Condition1 = aCondition1;
			m_Condition2 = aCondition2;
			m_Deciding = abDeciding ? CTriState.TRUE : CTriState.FALSE;
			m_Otherwise = abDeciding ? CTriState.FALSE : CTriState.TRUE;
		}

		/// <summary>
		/// The junction is empty when both parts are.
		/// </summary>
		public override bool IsEmpty
		{
			get
			{
				return (IsEmptyCondition(m_Condition1) && IsEmptyCondition(m_Condition2));
			}
		}

		/// <summary>
		/// The deciding result when a part gives it, otherwise NULL when a part is NULL (or both
		/// are empty), otherwise the other result.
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
			if (Decides(bResult1))
				return m_Deciding;

			CTriState bResult2 = m_Condition2.Execute
				(aTable,anRow);
			if (Decides(bResult2))
				return m_Deciding;

			if (bResult1.IsNull || bResult2.IsNull)
				return CTriState.NULL;

			return m_Otherwise;
		}

		private bool Decides(CTriState aResult)
		{
			return m_Deciding.IsTrue ? aResult.IsTrue : aResult.IsFalse;
		}
	}
}
