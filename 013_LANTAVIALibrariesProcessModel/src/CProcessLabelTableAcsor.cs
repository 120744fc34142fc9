/*
 * Maps process values to labels through a label table, using one column for values and one for
 * labels. SetRefColumn rebinds both by name, and lookups return an empty string until both indexes
 * lie within the table's columns.
 */
using System;


namespace LANTAVIA.Libraries.ProcessModel
{
  internal abstract class CProcessLabelTableAcsor
  {

    private CProcessLabelTable  m_Table     = null;
    private int                 m_ValueCol  = 0;
    private int                 m_LabelCol  = 0;

    private CProcessLabelTableAcsor() {}

    public CProcessLabelTableAcsor(CProcessLabelTable  table, int valueCol, int labelCol)
    {
      m_Table     = table;
      m_ValueCol  = valueCol;
      m_LabelCol  = labelCol;
    }

    protected int ValueColIndex
    {
      get {return m_ValueCol;}
    }

    protected int LabelColIndex
    {
      get {return m_LabelCol;}
    }

    public string ValueColName
    {
      get {return m_Table.GetColName(m_ValueCol);}
    }
    
    public string LabelColName
    {
      get {return m_Table.GetColName(m_LabelCol);}
    }


    /// <summary>
    /// With three columns, for example, indexes 0 to 2 are valid, while 3 or -1 makes this false.
    /// </summary>
    public bool IsRef
    {
      get {return m_ValueCol >= 0 && m_ValueCol < m_Table.ColCount && 
                  m_LabelCol >= 0 && m_LabelCol < m_Table.ColCount;}
    }

    public string GetLabel(CProcessValue prcValue)
    {
      if(!this.IsRef) return String.Empty;
      
      // Matches rows by equality on the value column.
      return m_Table.GetLabel(prcValue, m_ValueCol, m_LabelCol, CProcessLabelTable.eCompare.cllEqual);
    }
    
    public bool SetRefColumn(string valueCol, string labelCol)
    {
      m_ValueCol = m_Table.GetColIndex(valueCol);
      m_LabelCol = m_Table.GetColIndex(labelCol);

      return IsRef;
    }
  }
}
