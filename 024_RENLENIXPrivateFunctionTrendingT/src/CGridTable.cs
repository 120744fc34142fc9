using System.Xml.Schema;
using RENLENIX.PrivateFunction.Core;

namespace RENLENIX.PrivateFunction.Trending.Trend
{
    public class CGridTable : CDataTable
    {
        public CGridTable(CDatabase aTrendDatabase)
            : base(aTrendDatabase)
        {
        }

        public enum eGrid
        {
            ID,
            SCALE_ID,
            CURVE_ID,
            NAME,
            UNIT,
            THICK,
            BINARY,
            AUX_LINES,
            COLOR,
            ARCHIVE
        };

        private const string TABLENAME = "_GRIDDATA";

        public const string HEADER_ID = "Id";
        public const string HEADER_SCALEID = "ScaleId";
        public const string HEADER_CURVEID = "CurveId";

        ///<summary>
        /// Open Table
        ///</summary>
        public void GridTableOpen()
        {
            TableOpen(TABLENAME);
        }

        ///<summary>
        /// Close Table
        ///</summary>
        public void GridTableClose()
        {
            TableClose();
        }

        ///<summary>
        /// Return the Row with the specified Trending Id and the Curve ID
        ///</summary>
        ///<param name="aId">Trending Id</param>
        ///<param name="aCurveId">Curve ID</param>
        ///<returns>Returns the associated Row</returns>
        public string[] GetCurveRow(int aId, int aCurveId)
        {
            return GetDataSelectAnd(aId, HEADER_ID, aCurveId, HEADER_CURVEID); ;
        }

        ///<summary>
        /// Updates the Row. The headers are used for finding the correct row
        ///</summary>
        ///<param name="strValues">Represents the row (only one)</param>
        public void UpdateCurveRow(string[] strValues)
        {
            // The values have to be in the same order as the table headers
            UpdateDataSelectAnd(strValues, 0, HEADER_ID, 2, HEADER_CURVEID);
        }
    }
}
