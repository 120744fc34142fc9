using System;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.ProcessModel
{
    #region CProcessTagDepend class
    /// <summary>
    /// A depend controlled by a process tag: the tag tells it of changes of its value,
    /// so that the depends built on it are resolved again.
    /// </summary>
    public abstract class CProcessTagDepend : CProcessCtrlingDepend
    {
        protected CProcessTag m_ProcessTag = null;

        protected CProcessTagDepend(CProcessTag tag)
        {
            m_ProcessTag = tag;
            if (m_ProcessTag != null)
                m_ProcessTag.AddControledDepend(this);
        }

        protected CProcessTagDepend(CProcessTagDepend depend, ICloneProvider provider)
            : base(depend, provider)
        {
            m_ProcessTag = depend.m_ProcessTag;
            if ((provider != null) && (m_ProcessTag != null))
            {
                m_ProcessTag = (CProcessTag)m_ProcessTag.Clone(provider);
                if (m_ProcessTag != depend.m_ProcessTag)
                    m_ProcessTag.AddControledDepend(this);
            }
        }

        /// <summary>The controlling tag.</summary>
        public CProcessTag ProcessTag
        {
            get { return m_ProcessTag; }
        }

        /// <summary>Without a depend of its own it stands for the tag's value.</summary>
        protected override CProcessValue GetValue(CProcessValue[] argValues)
        {
            return (m_ProcessTag == null) ? CProcessValue.Empty : m_ProcessTag.Value;
        }

        public override string Name
        {
            get { return "[T]" + ((m_ProcessTag == null) ? string.Empty : m_ProcessTag.Name); }
        }
    }
    #endregion

    #region CProcessValueDepend class
    /// <summary>The value of a process tag as a depend.</summary>
    public class CProcessValueDepend : CProcessTagDepend
    {
        public CProcessValueDepend(CProcessTag tag)
            : base(tag)
        {
        }

        protected CProcessValueDepend(CProcessValueDepend depend, ICloneProvider provider)
            : base(depend, provider)
        {
        }

        public override string Name
        {
            get { return "[V]" + ((m_ProcessTag == null) ? string.Empty : m_ProcessTag.Name); }
        }

        public override ICloneSource SelfClone(ICloneProvider provider)
        {
            return new CProcessValueDepend(this, provider);
        }
    }
    #endregion
}
