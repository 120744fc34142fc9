using System.Xml.Schema;

namespace RENLENIX.PrivateFunction.Trending.Trend
{
    public class CGridRow
    {

        private int  m_ScaleId;        
        private int  m_CurveId;        
        private string m_Name;
        private string m_Unit;
        private bool m_Thick;        
        private bool m_Binary;        
        private bool m_AuxLines;        
        private uint m_Color;
        private bool m_Archive;

        public CGridRow()
        {
        
        }

        #region properties
        /// <summary>
        /// gets or sets m_ScaleId
        /// </summary>
        public int ScaleId
        {
            get { return m_ScaleId; }
            set { m_ScaleId = value; }
        }
        /// <summary>
        /// gets or sets m_CurveId
        /// </summary>
        public int CurveId
        {
            get { return m_CurveId; }
            set { m_CurveId = value; }
        }
        /// <summary>
        /// gets or sets m_Name
        /// </summary>
        public string Name
        {
            get { return m_Name; }
            set { m_Name = value; }
        }
        /// <summary>
        /// gets or sets m_Unit
        /// </summary>
        public string Unit
        {
            get { return m_Unit; }
            set { m_Unit = value; }
        }
        /// <summary>
        /// gets or sets m_Binary
        /// </summary>
        public bool Binary
        {
            get { return m_Binary; }
            set { m_Binary = value; }
        }
        /// <summary>
        /// gets or sets m_Thick
        /// </summary>
        public bool Thick
        {
            get { return m_Thick; }
            set { m_Thick = value; }
        }
        /// <summary>
        /// gets or sets m_AuxLines
        /// </summary>
        public bool AuxLines
        {
            get { return m_AuxLines; }
            set { m_AuxLines = value; }
        }
        /// <summary>
        /// gets or sets m_Color
        /// </summary>
        public uint Color
        {
            get { return m_Color; }
            set { m_Color = value; }
        }
        /// <summary>
        /// gets or sets m_Archive
        /// </summary>
        public bool Archive
        {
            get { return m_Archive; }
            set { m_Archive = value; }
        }
        #endregion

    }

}
