/*
 * Event data for a simulated communication, carrying a name, a value, a communication status, a
 * device status and a response code. All values are fixed at construction and exposed only through
 * getters. The single response code is wrapped in a one-element array. The response code text
 * keeps its initial fixed string, because neither constructor nor any setter here changes it.
 */
using System;

namespace RENLENIX.PrivateFunction.Mirror.Simulate
{
    public class CCommunicationEventArgs : EventArgs
    {
        private string m_Name = string.Empty;
        private string m_Value = string.Empty;
        private int m_CommunicationStatus = 0;
        private int m_DeviceStatus = 0;
        private int[] m_ResponseCode = null;
        private string m_ResponseCodeText = "see RESP_CODES_CMD table in HART_Comm_DB_*.xml.\n(The text is set from CommunicationSimulation-Dialog.)";

        /// <summary>
        /// Private, so instances can only be built with all five values.
        /// </summary>
        private CCommunicationEventArgs()
        {
        }

        public CCommunicationEventArgs(string name,
            string value,
            int communicationStatus,
            int deviceStatus,
            int responseCode)
        {
            m_Name = name;
            m_Value = value;
            m_CommunicationStatus = communicationStatus;
            m_DeviceStatus = deviceStatus;
            // Always a one-element array holding the code that was passed in.
            m_ResponseCode = new int[] { responseCode };
        }

        public string Name
        {
            get { return m_Name; }
        }
        public string Value
        {
            get { return m_Value; }
        }
        public int CommunicationStatus
        {
            get { return m_CommunicationStatus; }
        }
        public int DeviceStatus
        {
            get { return m_DeviceStatus; }
        }
        /// <summary>
        /// Returns the stored array itself, so a caller that changes its element changes this
        /// instance.
        /// </summary>
        public int[] ResponseCode
        {
            get { return m_ResponseCode; }
        }
        public string ResponseCodeText
        {
            get { return m_ResponseCodeText; }
        }
    }
}
