/*
 * Keeps the curve, Y-scale and optional X-scale objects of a trend viewer in step with a live
 * raw-data source and with a saved grid table. BuildListTrend creates one curve and one Y scale
 * per raw-data curve, bound to the viewer's curve and its axis, plus an X scale when bXYCurve is
 * set. UpdateListTrend later refreshes units, formats, gain and offset on those same objects, so
 * the build must run first. UpdateTrendList pushes the current samples into each viewer curve,
 * while grid rows and the grid table edit, save and reload curve display settings.
 */
using System;
using RENLENIX.PrivateFunction.Trending.Core;
using RENLENIX.PrivateFunction.Core;
using LANTAVIA.Libraries.EventLog;
using LANTAVIA.Libraries.ProcessModel;

namespace RENLENIX.PrivateFunction.Trending.Trend
{
    /// <summary>
    /// Renvoie une liste à jour de classes de courbes, d'axes et d'echelles. 
    /// </summary>
    public class CTrendClassListTrend : CTrendClassList
    {
        /// <summary>
        /// Set only through UnitTables and null until then; while it is null, UpdateGain and
        /// UpdateOffset return at once, so it must be assigned before BuildListTrend if readings
        /// are to be rescaled.
        /// </summary>
        private CDtmUnitTables m_UnitTables;

        public CTrendClassListTrend() : base()
        {
        }

        public CDtmUnitTables UnitTables
        {
            set
            {
                m_UnitTables = value;
            }
        }

        /// <summary>
        /// Transforme un CCurveClass en tableau de string.
        /// </summary>
        /// <param name="aCurveClass"></param>
        /// <returns></returns>
        private string[] GetStringFromCurve(CCurveClass aCurveClass)
        {
            // Each column is written at the slot given by its eGrid value, so sizing by the member
            // count fits only while those values stay below that count; an out-of-range write
            // throws, is logged below, and a partly filled array is returned.
            int iSize = System.Enum.GetValues(typeof(CGridTable.eGrid)).Length;
            string[] aStrArray = new string[iSize];

            try
            {
                // The ID column holds the list's m_Id, not a per-curve value, so every row saved
                // from this list shares it; LoadConfigGridData pairs it with the curve id to find
                // a row.
                aStrArray[(int)CGridTable.eGrid.ID] = m_Id.ToString();
                aStrArray[(int)CGridTable.eGrid.SCALE_ID] = aCurveClass.ScaleId.ToString();
                aStrArray[(int)CGridTable.eGrid.CURVE_ID] = aCurveClass.CurveId.ToString();
                aStrArray[(int)CGridTable.eGrid.NAME] = aCurveClass.Name;
                aStrArray[(int)CGridTable.eGrid.UNIT] = aCurveClass.Unit;
                aStrArray[(int)CGridTable.eGrid.AUX_LINES] = aCurveClass.AuxLines.ToString();
                aStrArray[(int)CGridTable.eGrid.THICK] = aCurveClass.Thick.ToString();
                aStrArray[(int)CGridTable.eGrid.BINARY] = aCurveClass.Binary.ToString();
                // The reverse path reads this text with Convert.ToInt32 and then casts the result
                // to uint.
                aStrArray[(int)CGridTable.eGrid.COLOR] = aCurveClass.GetColor().ToString();
                aStrArray[(int)CGridTable.eGrid.ARCHIVE] = aCurveClass.Archive.ToString();

            }
            catch (Exception theException)
            {
                CTraceLog.TraceErrorException(theException);
            }
            return aStrArray;
        }

        /// <summary>
        /// A partir d'un tableau de string, on met à jour un CCurveClass.
        /// </summary>
        /// <param name="aCurveClass"></param>
        /// <param name="aStrArray"></param>
        /// <returns></returns>
        private CCurveClass GetCurveFromString(CCurveClass aCurveClass, string[] aStrArray)
        {
            // A null curve is returned unchanged. Fields are assigned in order, so when a
            // conversion fails (say "abc" for SCALE_ID, or "yes" for AUX_LINES, since
            // Convert.ToBoolean accepts only True/False text), the fields already set keep their
            // new values, the rest keep their old ones, and the error is only logged.
            if (aCurveClass == null)
                return aCurveClass;

            try
            {
                aCurveClass.ScaleId = Convert.ToUInt16(aStrArray[(int)CGridTable.eGrid.SCALE_ID]);
                aCurveClass.CurveId = Convert.ToUInt16(aStrArray[(int)CGridTable.eGrid.CURVE_ID]);
                aCurveClass.Name = aStrArray[(int)CGridTable.eGrid.NAME];
                aCurveClass.Unit = aStrArray[(int)CGridTable.eGrid.UNIT];
                aCurveClass.AuxLines = Convert.ToBoolean(aStrArray[(int)CGridTable.eGrid.AUX_LINES]);
                aCurveClass.Thick = Convert.ToBoolean(aStrArray[(int)CGridTable.eGrid.THICK]);
                aCurveClass.Binary = Convert.ToBoolean(aStrArray[(int)CGridTable.eGrid.BINARY]);
                aCurveClass.Archive = Convert.ToBoolean(aStrArray[(int)CGridTable.eGrid.ARCHIVE]);
                aCurveClass.SetColor((uint)Convert.ToInt32(aStrArray[(int)CGridTable.eGrid.COLOR]));
            }
            catch (Exception theException)
            {
                CTraceLog.TraceErrorException(theException);
            }
            return aCurveClass;
        }

        /// <summary>
        /// Initialise entierement la liste des courbes, des axes et des echelles.
        /// </summary>
        /// <param name="a_RawDatas"></param>
        /// <param name="a_Trend"></param>
        /// <param name="bXYCurve"></param>
        private void BuildCurveAndScaleList(CRawDatas a_RawDatas, AxTalneFen.AxDtmTrendViewer31 a_Trend, bool bXYCurve)
        {
            // Entries are appended to m_XScales, m_Curves and m_YScales without clearing, so a
            // second call adds duplicates; a failure partway leaves the lists partly built.
            try
            {
                CCurveClass objCurveClass;
                CYScaleClass objYScale;
                if (bXYCurve)
                {
                    CXScaleClass objXScale = new CXScaleClass();
                    TalneFen.TVXScale objTVXScale = (TalneFen.TVXScale)a_Trend.get_XScale(0);
                    objXScale.TrendScale = objTVXScale;
                    // Index -1 asks the raw data for the X channel; the same index gives the X
                    // value in UpdateTrendList.
                    objXScale.Unit = a_RawDatas.GetCurveUnit(-1);
                    objXScale.ScaleId = 0;
                    objXScale.SetName(a_RawDatas.GetCurveName(-1));
                    objXScale.Visible = true;
                    m_XScales.Add(objXScale);
                }
                // The loop index serves as viewer curve index, curve id and scale id alike, so
                // curve i starts on Y scale i; the update methods later pass the same index to
                // GetCurve and GetYScale.
                for (Int16 iIndex = 0; iIndex < a_RawDatas.CurveCount; iIndex++)
                {
                    objCurveClass = new CCurveClass();
                    TalneFen.TVCurve objTVCurve = (TalneFen.TVCurve)a_Trend.get_Curve(iIndex);
                    objCurveClass.TrendCurve = objTVCurve;
                    objCurveClass.ScaleId = iIndex;
                    objCurveClass.CurveId = iIndex;
                    objCurveClass.Name = a_RawDatas.GetCurveName(iIndex);
                    objCurveClass.Unit = a_RawDatas.GetCurveUnit(iIndex);
                    objCurveClass.DisplayFormat = a_RawDatas.GetCurveDisplayFormat(iIndex);
                    // Gain and offset are computed only after TrendCurve and Unit are set, because
                    // they compare Unit with the process unit and write into TrendCurve.Data.
                    UpdateGain(objCurveClass);
                    UpdateOffset(objCurveClass);

                    m_Curves.Add(objCurveClass);

                    objYScale = new CYScaleClass();
                    // The wrapper takes the axis the viewer curve already references, so curve and
                    // scale share the viewer's own Y axis object.
                    TalneFen.TVYScale objTVYScale = (TalneFen.TVYScale)objTVCurve.YScale;
                    objYScale.TrendScale = objTVYScale;
                    objYScale.ScaleId = iIndex;
                    // Copies whatever Binary the fresh curve holds; LoadConfigGridData and
                    // UpdateCurveFromRow later overwrite the curve and the scale flag together.
                    objYScale.Binary = objCurveClass.Binary;
                    objYScale.Unit = a_RawDatas.GetCurveUnit(iIndex);
                    objYScale.SetName(a_RawDatas.GetCurveName(iIndex));
                    objYScale.Visible = true;
                    m_YScales.Add(objYScale);
                }
            }
            catch (Exception theException)
            {
                CTraceLog.TraceErrorException(theException);
            }
        }

        /// <summary>
        /// Met a jour la liste des courbes, des axes et des echelles.
        /// </summary>
        /// <param name="a_RawDatas"></param>
        /// <param name="a_Trend"></param>
        /// <param name="bXYCurve"></param>
        private void UpdateCurveAndScaleList(CRawDatas a_RawDatas, AxTalneFen.AxDtmTrendViewer31 a_Trend, bool bXYCurve)
        {
            try
            {
                CCurveClass objCurveClass;
                CYScaleClass objYScale;
                if (bXYCurve)
                {
                    // Only units, display formats, gain and offset are refreshed; names, ids and
                    // scale assignments stay as built. Any exception, including one raised when a
                    // lookup finds no object for an index, is logged and skips the remaining
                    // curves.
                    CXScaleClass objXScale = GetXScale(0);
                    objXScale.Unit = a_RawDatas.GetCurveUnit(-1);
                }
                for (Int16 iIndex = 0; iIndex < a_RawDatas.CurveCount; iIndex++)
                {
                    objCurveClass = GetCurve(iIndex);
                    objCurveClass.Unit = a_RawDatas.GetCurveUnit(iIndex);
                    objCurveClass.DisplayFormat = a_RawDatas.GetCurveDisplayFormat(iIndex);
                    UpdateGain(objCurveClass);
                    UpdateOffset(objCurveClass);

                    objYScale = GetYScale(iIndex);
                    objYScale.Unit = a_RawDatas.GetCurveUnit(iIndex);
                }
            }
            catch (Exception theException)
            {
                CTraceLog.TraceErrorException(theException);
            }
        }

        /// <summary>
        /// Construit les listes liees au tendances.
        /// </summary>
        /// <param name="a_RawDatas"></param>
        /// <param name="a_Trend"></param>
        /// <param name="bXYCurve"></param>
        public void BuildListTrend(CRawDatas a_RawDatas, AxTalneFen.AxDtmTrendViewer31 a_Trend, bool bXYCurve)
        {
            BuildCurveAndScaleList(a_RawDatas, a_Trend, bXYCurve);
        }

        /// <summary>
        /// Met a jour les listes liees au tendances.
        /// </summary>
        /// <param name="a_RawDatas"></param>
        /// <param name="a_Trend"></param>
        /// <param name="bXYCurve"></param>
        public void UpdateListTrend(CRawDatas a_RawDatas, AxTalneFen.AxDtmTrendViewer31 a_Trend, bool bXYCurve)
        {
            UpdateCurveAndScaleList(a_RawDatas, a_Trend, bXYCurve);
        }

        /// <summary>
        /// Met a jour les données des courbes.
        /// </summary>
        /// <param name="a_RawDatas"></param>
        /// <param name="a_Trend"></param>
        /// <param name="bXYCurve"></param>
        public void UpdateTrendList(CRawDatas a_RawDatas, AxTalneFen.AxDtmTrendViewer31 a_Trend, bool bXYCurve)
        {
            try
            {
                // Each Y value is the raw value times its conversion factor, e.g. 2.5 with factor
                // 100 gives 250.
                for (Int16 iIndex = 0; iIndex < a_RawDatas.CurveCount; iIndex++)
                {
                    CCurveClass objCurveClass = GetCurve(iIndex);
                    TalneFen.TVCurve objTVCurve = objCurveClass.TrendCurve;
                    TalneFen.TVData objData = objTVCurve.Data;
                    double dValue = a_RawDatas.GetCurveValue(iIndex);
                    objData.yValue = dValue * a_RawDatas.GetCurveConvFactor(iIndex);
                    // In XY mode X is the X channel's value times its own factor; otherwise X is
                    // the current UTC time as an OLE Automation date, read again for every curve,
                    // so curves in one pass can get slightly different times.
                    if (bXYCurve)
                    {
                        objData.xValue = a_RawDatas.GetCurveValue(-1) * a_RawDatas.GetCurveConvFactor(-1);
                    }
                    else
                    {
                        DateTime objUtcTime = DateTime.UtcNow;
                        objData.xValue = objUtcTime.ToOADate();
                    }
                }
            }
            catch (Exception theException)
            {
                CTraceLog.TraceErrorException(theException);
            }
        }

        /// <summary>
        /// Mise a jour du gain pour relecture.
        /// </summary>
        /// <param name="curveClass"></param>
        public void UpdateGain(CCurveClass curveClass)
        {
            // Needs both the curve and the unit tables; the table is chosen by the curve's process
            // reference unit, and a missing table leaves the gain untouched.
            if (curveClass == null || m_UnitTables == null)
                return;

            try
            {
                CProcessUnit unit1 = curveClass.ProcessUnit;
                CXMLUnitTable tbl1 = m_UnitTables.GetXMLUnitTable(unit1.RefUnit);
                if (tbl1 == null)
                    return;
                int i1 = tbl1.Find(unit1.RefUnit, true);
                // YGain is reference-unit gain divided by display-unit gain, e.g. 1 and 1000 give
                // 0.001; a display gain of 0 leaves YGain as it was.
                double i11 = tbl1.GetGain(i1);

                int i2 = tbl1.Find(curveClass.Unit, true);
                double i21 = tbl1.GetGain(i2);
                TalneFen.TVCurve objTVCurve = curveClass.TrendCurve;
                TalneFen.TVData objData = objTVCurve.Data;
                if (i21 != 0)
                    objData.YGain = i11 / i21;
            }
            catch (Exception theException)
            {
                CTraceLog.TraceErrorException(theException);
            }
        }

        /// <summary>
        /// Mise a jour du offset pour relecture.
        /// </summary>
        /// <param name="curveClass"></param>
        public void UpdateOffset(CCurveClass curveClass)
        {
            if (curveClass == null || m_UnitTables == null)
                return;

            try
            {
                CProcessUnit unit1 = curveClass.ProcessUnit;
                CXMLUnitTable tbl1 = m_UnitTables.GetXMLUnitTable(unit1.RefUnit);
                if (tbl1 == null)
                    return;
                int i1 = tbl1.Find(unit1.RefUnit, true);
                double i11 = tbl1.GetOffset(i1);

                int i2 = tbl1.Find(curveClass.Unit, true);
                double i21 = tbl1.GetOffset(i2);
                TalneFen.TVCurve objTVCurve = curveClass.TrendCurve;
                TalneFen.TVData objData = objTVCurve.Data;
                // YOffset is reference offset minus display-unit offset, e.g. 0 and 32 give -32;
                // unlike the gain there is no zero case to guard.
                objData.YOffset = i11 - i21;
            }
            catch (Exception theException)
            {
                CTraceLog.TraceErrorException(theException);
            }
        }

        /// <summary>
        /// indique si un axe a des courbes binaires
        /// </summary>
        /// <param name="aGridRow"></param>
        /// <returns></returns>
        public bool IsScaleBinary(CGridRow aGridRow)
        {
            // Looks for another curve (different CurveId) on the row's scale and returns the
            // Binary flag of the first one in list order; false means no other curve shares that
            // scale.
            foreach (CCurveClass objCurve in CurveList)
            {
                if (objCurve.CurveId != aGridRow.CurveId)
                {
                    if (objCurve.ScaleId == aGridRow.ScaleId)
                    {
                        return objCurve.Binary;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Met a jour une courbe a partir d'une ligne de grille
        /// </summary>
        /// <param name="aGridRow"></param>
        public void UpdateCurveFromRow(CGridRow aGridRow)
        {
            foreach (CCurveClass objCurve in CurveList)
            {
                // Only the first curve with the row's CurveId is changed. It is moved to the Y
                // scale named by the row and rebound to that scale's viewer axis, then its
                // settings are copied.
                if (objCurve.CurveId == aGridRow.CurveId)
                {
                    CYScaleClass objYScale = GetYScale(aGridRow.ScaleId);
                    objCurve.ScaleId = objYScale.ScaleId;
                    objCurve.TrendYScale = objYScale.TrendScale;
                    objCurve.AuxLines = aGridRow.AuxLines;
                    objCurve.Unit = aGridRow.Unit;
                    objCurve.Binary = aGridRow.Binary;
                    objCurve.Thick = aGridRow.Thick;
                    objCurve.SetColor(aGridRow.Color);
                    objCurve.Archive = aGridRow.Archive;
                    // The scale takes the unit and Binary flag of the curve just edited, so when
                    // curves share a scale the last edit wins.
                    objYScale.Unit = objCurve.Unit;
                    objYScale.Binary = objCurve.Binary;
                    break;
                }
            }
        }

        /// <summary>
        /// Met a jour un axe a partir d'un ligne de grille
        /// </summary>
        /// <param name="aGridRow"></param>
        public void UpdateScaleFromRow(CGridRow aGridRow)
        {
            foreach (CYScaleClass objScale in YScaleList)
            {
                if (objScale.ScaleId == aGridRow.ScaleId)
                {
                    // Only the name comes from the row; CheckEmptyScale then runs on the renamed
                    // scale.
                    objScale.SetName(aGridRow.Name);
                    CheckEmptyScale(objScale);
                    break;
                }
            }
        }

        /// <summary>
        /// Sauve les courbes
        /// </summary>
        /// <param name="aGridTable"></param>
        public void SaveConfigGridData(CGridTable aGridTable)
        {
            // The table is opened, filled with one row per curve, saved and closed in that order;
            // there is no try here, so an exception from the table skips TableSave and
            // GridTableClose.
            aGridTable.GridTableOpen();
            string[] aStrArray;
            foreach (CCurveClass objCurveClass in CurveList)
            {
                aStrArray = null;
                // GetStringFromCurve logs its own errors, so a curve that fails to convert is
                // still written, with a partly filled row.
                aStrArray = GetStringFromCurve(objCurveClass);
                aGridTable.UpdateCurveRow(aStrArray);
            }
            aGridTable.TableSave();
            aGridTable.GridTableClose();
        }

        /// <summary>
        /// charge les courbes
        /// </summary>
        /// <param name="aGridTable"></param>
        public void LoadConfigGridData(CGridTable aGridTable)
        {
            aGridTable.GridTableOpen();

			try
			{
				string[] aStrArray;
				foreach (CCurveClass objCurveClass in CurveList)
				{
					aStrArray = null;
					// A null row means nothing was saved for this curve, which then keeps its
					// current settings.
					aStrArray = aGridTable.GetCurveRow(m_Id, objCurveClass.CurveId);
					if (aStrArray != null)
					{
						// Unit and ScaleId are not restored from the row, so the scale below takes
						// the curve's current unit and only its Binary flag comes from the file.
						objCurveClass.Name = aStrArray[(int)CGridTable.eGrid.NAME];
						objCurveClass.AuxLines = Convert.ToBoolean(aStrArray[(int)CGridTable.eGrid.AUX_LINES]);
						objCurveClass.Thick = Convert.ToBoolean(aStrArray[(int)CGridTable.eGrid.THICK]);
						objCurveClass.Binary = Convert.ToBoolean(aStrArray[(int)CGridTable.eGrid.BINARY]);
						objCurveClass.SetColor((uint)Convert.ToInt32(aStrArray[(int)CGridTable.eGrid.COLOR]));
						objCurveClass.Archive = Convert.ToBoolean(aStrArray[(int)CGridTable.eGrid.ARCHIVE]);
						CYScaleClass objScale = GetYScale(objCurveClass.ScaleId);
						objScale.Binary = objCurveClass.Binary;
						objScale.Unit = objCurveClass.Unit;
					}
				}
			}
			catch (Exception theException)
			{
				// A bad value stops loading for the remaining curves, but the close below still
				// runs because it sits outside the try.
				CTraceLog.TraceErrorException(theException);
			}

            aGridTable.GridTableClose();
        }
    }
}
