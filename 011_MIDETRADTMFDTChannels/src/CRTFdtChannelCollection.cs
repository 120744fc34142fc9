/*
 * Stores FDT channels in insertion order next to a parallel list of string keys, so a channel can
 * be fetched by its key or by a one-based number; AddChannel fills both lists together.
 */
using System;
using System.Collections;
using Jigfdt.Fdt100;

namespace MIDETRA.DTM.FDT.Channels
{
	public class CRTFdtChannelCollection : System.Collections.ReadOnlyCollectionBase, IFdtChannelCollection
	{
		/// <summary>
		/// Parallel to InnerList: the key at each position belongs to the channel at the same
		/// position.
		/// </summary>
		private ArrayList m_Keys;

		#region IFdtChannelCollection Implementations

		IFdtChannel IFdtChannelCollection.get_Item(ref Object aIndex)
		{
			int lIndex = -1;
			// Strings are looked up as keys; any other value is a one-based position, so 1 returns
			// the first channel.
			if(aIndex.GetType() == typeof(System.String))
			{
				lIndex = m_Keys.IndexOf(aIndex);
			}
			else
			{
				try
				{
					lIndex = Convert.ToInt32(aIndex) - 1;
				}
				catch (InvalidCastException e)
				{
					throw new System.ArgumentException("Index must be a string or an integer value.","aIndex",e);
				}
			}
			// A key that is not found gives -1 from IndexOf and is rejected here as well.
			if (lIndex < 0 || lIndex >= InnerList.Count)
			{
				throw new System.ArgumentOutOfRangeException("aIndex",aIndex,"Index is out of range or key was not found.");
			}
			return (IFdtChannel)InnerList[lIndex];
		}

		int IFdtChannelCollection.Count => Count;

		IEnumerator IFdtChannelCollection.GetEnumerator()
		{
			return base.GetEnumerator();
		}

		#endregion

		public CRTFdtChannelCollection()
		{
			m_Keys = new ArrayList();
		}

		public void AddChannel(IFdtChannel aChannel, string aChannelId)
		{
			// Checking before either Add keeps the two lists the same length.
			if (m_Keys.Contains(aChannelId))
			{
				throw new ArgumentException("Key is already in collection.", "aChannelId");
			}
			else
			{
				InnerList.Add(aChannel);
				m_Keys.Add(aChannelId);
			}
		}
	}
}
