/*
 * Counts active coming and going events, plus a balance that rises with coming triggers and falls
 * with going triggers, and reduces these to an event level. Coming counts take precedence over
 * going counts, and both take precedence over the balance.
 */
namespace LANTAVIA.Libraries.ProcessModel
{
	public class CProcessEventLevel
	{
		public CProcessEventLevel()
		{
		}

        public enum eEventLevel
        {
            elInvalid = 0   // invalid
            , elLevel0 = 1  // not comming or going
            , elLevel1 = 2  // coming or going
            , elLevel2 = 3  // (coming or going) & going
            , elLevel3 = 4  // (coming or going) & comming
        }

        private int m_Coming = 0;
        private int m_Going = 0;
        private int m_CGCount = 0;

        /// <summary>
        /// Counters never go below zero. A step that would do so logs a warning and returns 0.
        /// </summary>
        private int CounterStep(int counter, int step)
        {
            counter +=  step;
            if(counter >= 0)
                return counter;
            EventLog.CTraceLog.TraceWarning("An event counter is 0");	
            return 0;
        }

        /// <summary>
        /// Sets only the balance, so Level reports elLevel1 until a trigger changes the counters.
        /// </summary>
        public void InitAsComing()
        {
            m_CGCount = 1;
        }
        public void Reset()
        {
            m_Coming = 0;
            m_Going = 0;
            m_CGCount = 0;
        }
        /// <summary>
        /// A quit decrements the matching counter and a non-quit increments it. The balance changes
        /// only on non-quit triggers and is floored at 0. For example, a coming trigger followed by
        /// a going trigger gives Coming=1, Going=1, balance 0, which reads as elLevel3.
        /// </summary>
        public void Trigger(bool coming, bool quit)
        {
            int step = quit ? -1 : 1;
            if(coming)
                m_Coming = CounterStep(m_Coming, step);
            else
                m_Going = CounterStep(m_Going, step);

            // do not deccrement into negative
            if(!quit)
            {
                m_CGCount += coming ? 1: -1;
                if(m_CGCount < 0)
                    m_CGCount = 0;
            }
        }

        /// <summary>
        /// The checks run in order Coming, then Going, then the balance. The first positive one
        /// decides the level, and elLevel0 results only when all three are zero.
        /// </summary>
        public eEventLevel Level
        {
            get
            {
                if(m_Coming > 0)
                    return eEventLevel.elLevel3;
                if(m_Going > 0)
                    return eEventLevel.elLevel2;
                if(m_CGCount > 0)
                    return eEventLevel.elLevel1;
                return eEventLevel.elLevel0;
            }
        }
	}
}
