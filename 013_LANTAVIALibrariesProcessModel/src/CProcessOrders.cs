/*
 * Defines process orders that carry no tag data, a two-order swap for cyclic acquisition, and
 * typed queues that pass orders between producers and consumers. CProcessTerminateOrder and
 * CEmptyOrder each keep one shared instance, and CloneEmpty hands back that same instance.
 * CProcessCyclicOrder starts with its first order marked Read and Cyclic, and NotifyNewAcquire
 * marks the second one the same way. AcquisitionDone then swaps the two on success and resets
 * whichever order is left in the new slot. The queue classes wrap CQueue, and each one casts
 * dequeued objects back to its order type. CProcessMultiOrderQueue picks a queue by the order's
 * exact runtime type.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using LANTAVIA.Libraries.IpcNet;

namespace LANTAVIA.Libraries.ProcessModel
{
    #region CProcessTerminateOrder

    /// <summary>
    /// IsTerminate is true and every tag operation either refuses or does nothing, so Count stays 0
    /// and reads give Empty values.
    /// </summary>
    internal class CProcessTerminateOrder: CProcessOrder
    {
        /// <summary>
        /// Refusing every tag keeps the order permanently empty.
        /// </summary>
        protected override bool AddTag(CProcessTag tag)
	{
	    return false;
	}

        protected override bool AddTagValue(CProcessTag tag, CProcessValue prcValue)
	{
	    return false;
	}


	/// <summary>
	/// Shared by Terminate and by CloneEmpty, so every terminate request is this one object.
	/// </summary>
	static private CProcessTerminateOrder cTerminate = new CProcessTerminateOrder();

	internal static CProcessOrder Terminate
        {
            get 
	    {
		return cTerminate;
            }
        }

	internal override bool IsTerminate
	{
	    get 
	    {
		return true;
	    }
	}

 	public override int Count
        {
            get 
	    {
		return 0;
            }
        }

        public override IProcessTransId GetTransId(int index)
        {
	    // With no tags present, every index maps to the invalid id.
	    return CProcessTransId.cInvalid;
	}

        public override CProcessTransIdList TransIdList
        {
            get 
	    {
		return null;
            }
        }

	public override bool RemoveTag(CProcessTag tag)
	{
	    return false;
        }

        public override void SuspendTag(CProcessTag tag, bool exclude)
	{
        }

        public override CProcessValue ReadProcessValue(CProcessTag tag)
	{
	    return CProcessValue.Empty;
        }

	public override void WriteProcessValue(CProcessTag tag, CProcessValue prcValue)
        {
        }

        public override CProcessValue GetProcessValue(int index)
        {
	    return CProcessValue.Empty;
	}
        public override void SetProcessValue(int index, CProcessValue prcValue)
        {
        }
	/// <summary>
	/// Returns the shared instance, since there is no state to copy.
	/// </summary>
	public override CProcessOrder CloneEmpty()
	{
	    return this;
	}

        public override CProcessTagErrorCode GetErrorCode(int anIndex)
	{
	    // CEmptyOrder gives SuccessCode for the same query, which is how the two empty orders
	    // differ for error checks.
	    return CProcessTagErrorCode.UnknownError;
	}

        public override void SetErrorCode(int index, CProcessTagErrorCode error)
        {
        }

	public CProcessTerminateOrder()
	    : base()
	{
	}	
    }

    #endregion
    #region CEmptyOrder

    /// <summary>
    /// Adds and removes report success but store nothing. Reads give CProcessValue.Empty and error
    /// queries give SuccessCode.
    /// </summary>
    internal class CEmptyOrder: CProcessOrder
    {
        protected override bool AddTag(CProcessTag tag)
	{
	    return true;
	}

        protected override bool AddTagValue(CProcessTag tag, CProcessValue prcValue)
	{
	    return true;
	}

        public override int Count
	{
	    get { return 0; }
	}

        public override IProcessTransId GetTransId(int index)
        {
	    return CProcessTransId.cInvalid;
	}

        public override CProcessTransIdList TransIdList
        {
            get { return null; }
	}

        public override bool RemoveTag(CProcessTag tag)
	{
	    return true;
        }

        public override void SuspendTag(CProcessTag tag, bool exclude)
	{
        }

        public override CProcessValue ReadProcessValue(CProcessTag tag)
	{
	    return CProcessValue.Empty;
        }
        public override void WriteProcessValue(CProcessTag tag, CProcessValue prcValue)
        {
        }

        public override CProcessValue GetProcessValue(int index)
        {
	    return CProcessValue.Empty;
	}

        public override void SetProcessValue(int index, CProcessValue prcValue)
        {
        }

        public override CProcessOrder CloneEmpty()
	{
	    return this;
	}

        public override CProcessTagErrorCode GetErrorCode(int anIndex)
	{
	    return CProcessTagErrorCode.SuccessCode;
	}

        public override void SetErrorCode(int index, CProcessTagErrorCode error)
        {
        }

        /// <summary>
        /// CloneEmpty returns this same instance, so cloning an empty order never allocates.
        /// </summary>
        public static CEmptyOrder Empty = new CEmptyOrder();

        public CEmptyOrder() : base()
        {
        }
    }

    #endregion

#region CProcessCyclicOrder


    internal class CProcessCyclicOrder 
    {
        protected CProcessCyclicOrder()
	{
	}

	/// <summary>
	/// order1 is marked Read and Cyclic at once and becomes current. order2 stays unmarked until
	/// NotifyNewAcquire is called.
	/// </summary>
	public CProcessCyclicOrder(CProcessOrder order1, CProcessOrder order2)
	{
	    m_CurrentOrder = order1;
            m_CurrentOrder.Read = true;
            m_CurrentOrder.Cyclic = true;
	    m_NewOrder = order2;
	}

	public CProcessOrder CurrentOrder
	{
            get { return m_CurrentOrder; }
	}

	public CProcessOrder NewOrder
	{
	    get 
	    {
		return m_NewOrder;
	    }
	}

	public bool IsNewAcquired(CProcessOrder order)
	{
	    // True only when the given order is the current one and the pending order has been marked
	    // by NotifyNewAcquire.
	    return (m_CurrentOrder == order) && m_NewOrder.IsCyclic;
	}

	public void NotifyNewAcquire()
	{
	    m_NewOrder.Read = true;
	    m_NewOrder.Cyclic = true;
	}

	/// <summary>
	/// On success the orders swap, so the newly acquired order becomes current. Either way, the
	/// order left in the new slot is cleared and unmarked. After a success that is the previous
	/// current order; after a failure it is the rejected order. The next acquisition therefore
	/// starts from empty.
	/// </summary>
	public void AcquisitionDone(bool res)
	{
            if (res)
            {
                CProcessOrder tempOrder = m_CurrentOrder;
                m_CurrentOrder = m_NewOrder;
                m_NewOrder = tempOrder;
            }
            
            m_NewOrder.Clear();
            m_NewOrder.Read = false;
            m_NewOrder.Cyclic = false;
        }
	
	private CProcessOrder m_CurrentOrder = null;
	private CProcessOrder m_NewOrder = null;
    }

#endregion

#region CProcessTriggerQueue
    public class CProcessTriggerQueue : CQueue
    {
	/// <summary>
	/// The as cast turns an object of another type into null rather than throwing.
	/// </summary>
	private CProcessTriggerOrder ToTriggerOrder(object triggerOrder)
	{
	    try
	    {
		if (triggerOrder != null)
		{
		    return (triggerOrder as CProcessTriggerOrder);
		}
	    }
	    catch(Exception)
	    {
	    }
	    return null;
	}

	public bool AddOrder(CProcessTriggerOrder order)
	{
	    // Add's status is turned into a bool through IsFailed.
	    return !IsFailed(Add(order));
	}

  	public CProcessTriggerOrder WaitOrder(int milliseconds, ref eState res)
	{
	    // res is reset to Ok before the wait, so a timeout or failure is reported only by what
	    // WaitObject writes into it.
	    res = eState.Ok;
	    Object obj = base.WaitObject(milliseconds, ref res);
	    if (null == obj)
	    {
		return null;
	    }
	    return ToTriggerOrder(obj);
	}
	public CProcessTriggerOrder TryWaitOrder()
	{
	    // Returns at once, giving null when nothing is queued.
	    Object obj = base.TryWaitObject();
	    if (null == obj)
	    {
		return null;
	    }
	    return ToTriggerOrder(obj);
	}
    }
#endregion

#region Process order queue
    public class CProcessOrderQueue: CQueue
    {
	public CProcessOrderQueue()
	{
	}

	private CProcessOrder ToProcessOrder(object prcOrder)
	{
	    try
	    {
		if (prcOrder != null)
		{
		    return (prcOrder as CProcessOrder);
		}
	    }
	    catch(Exception)
	    {
	    }
	    return null;
	}

	public bool AddOrder(CProcessOrder order)
	{
	    return !IsFailed(Add(order));
	}

	public bool Wait(int milliseconds)
	{
	    // The result of the base wait is discarded, and the method returns true whatever happened.
	    base.Wait(milliseconds);
	    return true;
	}

 	public CProcessOrder TryWaitOrder()
	{
	    Object obj = base.TryWaitObject();
	    if (null == obj)
	    {
		return null;
	    }
	    return ToProcessOrder(obj);
	}
    }
#endregion

#region Multi Queue

    /// <summary>
    /// Lookups use the exact runtime type as the key, so a derived order type needs its own entry.
    /// </summary>
    public class CProcessMultiOrderQueue
    {
        private CProcessMultiOrderQueue()
	{
	}

        public CProcessMultiOrderQueue(Type type, CProcessOrderQueue mainQueue)
        {
	    // Replaces the table created by the field initializer, then registers the main queue under
	    // the given type.
	    m_Queues = new Hashtable();
	    m_MainQueue = mainQueue;
	    AddQueue(type, m_MainQueue);
	}

        public bool Contains(Type orderType)
        {
	    return m_Queues.Contains(orderType);
	}

        public bool AddQueue(Type orderType, CProcessOrderQueue queue)
        {
	    // The first registration for a type wins; a duplicate returns false and keeps the existing
	    // queue.
	    if (m_Queues.Contains(orderType))
            {
                return false;
            }
	    m_Queues.Add(orderType, queue);
	    return true;
	}

        public bool AddOrder(CProcessOrder order)
        {
	    // The Hashtable indexer gives null for an unknown key, so an order of an unregistered type
	    // is refused with false.
	    CProcessOrderQueue queue = (CProcessOrderQueue)m_Queues[order.GetType()];
	    return (queue != null) && queue.AddOrder(order);
	}

	public CProcessOrder TryWaitOrder(Type orderType)
        {
	    CProcessOrderQueue queue = m_MainQueue;
	    // A null type selects the main queue; an unregistered type gives null.
	    if (orderType != null)
            {
	        queue = (CProcessOrderQueue)m_Queues[orderType];
	    }
	    
	    if (queue != null)
	    {
		return queue.TryWaitOrder();
	    }
	    return null;
	}
	System.Collections.Hashtable m_Queues = new System.Collections.Hashtable();
	CProcessOrderQueue m_MainQueue = null;
    }

#endregion

#region CProcessSyncQueue

    public class CProcessSyncQueue : CQueue
    {
	public CProcessSyncQueue()
	{
	}

	private CProcessOrder ToProcessOrder(object prcOrder)
	{
	    try
	    {
		if (prcOrder != null)
		{
		    return (prcOrder as CProcessOrder);
		}
	    }
	    catch(Exception)
	    {
	    }
	    return null;
	}

	public bool AddOrder(CProcessOrder order)
	{
	    return !IsFailed(Add(order));
	}

        public CProcessOrder WaitOrder()
        {
            eState nState = eState.Ok;
            // Blocks with no timeout; the state written into nState is not examined.
            Object obj = base.WaitObject(System.Threading.Timeout.Infinite, ref nState);
            if (null == obj)
            {
                return null;
            }
            return ToProcessOrder(obj);
	}
    }
#endregion
}
