using System;
using System.Collections;

namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// A list of strings kept as one delimited text (comma by default).
  /// </summary>
  public class CDelimitList
  {
    private const char cDefaultDelimiter = ',';

    private char m_Delimiter = cDefaultDelimiter;
    private ArrayList m_Items = new ArrayList();

    #region ctor
    public CDelimitList()
    {
    }
    public CDelimitList(char delimiter)
    {
      m_Delimiter = delimiter;
    }
    /// <summary>The items of a comma delimited text.</summary>
    public CDelimitList(string list)
    {
      if (string.IsNullOrEmpty(list))
        return;
      foreach (string item in list.Split(m_Delimiter))
        m_Items.Add(item.Trim());
    }
    #endregion

    public int Count
    {
      get { return m_Items.Count; }
    }
    public void Add(string item)
    {
      m_Items.Add(item);
    }
    /// <summary>The index of the item, -1 when the list does not hold it.</summary>
    public int Find(string item)
    {
      return m_Items.IndexOf(item);
    }
    /// <summary>The item at the index, empty text outside the list.</summary>
    public string GetAt(int index)
    {
      if ((index < 0) || (index >= m_Items.Count))
        return string.Empty;
      return (string)m_Items[index];
    }
    public override string ToString()
    {
      return string.Join(m_Delimiter.ToString(), (string[])m_Items.ToArray(typeof(string)));
    }
    public static implicit operator string(CDelimitList list)
    {
      return (list == null) ? string.Empty : list.ToString();
    }
  }
}
