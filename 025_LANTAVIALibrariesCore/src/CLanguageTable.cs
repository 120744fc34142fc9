namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// Texts of one language by key, opened from a language description.
  /// </summary>
  public abstract class CLanguageTable
  {
    #region ctor
    protected CLanguageTable()
    {
    }
    #endregion

    #region overrides
    protected abstract int Count { get; }
    /// <summary>The position of the key, -1 when the table does not hold it.</summary>
    protected abstract int FindKey(string key);
    protected abstract string GetItem(int position);
    protected abstract string GetKey(int position);

    public abstract string LanguageId { get; }
    public abstract bool Open(CLanguageDesc languageDesc);
    public abstract string GetText(string key);
    public abstract string GetText(string source, string key);
    public abstract string GetTextFromFirst(string key);
    #endregion

    public bool Contains(string key)
    {
      return FindKey(key) != -1;
    }
  }

  /// <summary>
  /// Describes where the tables of a language are: opened for a language id, it names
  /// each table by index.
  /// </summary>
  public abstract class CLanguageDesc
  {
    #region ctor
    protected CLanguageDesc()
    {
    }
    #endregion

    #region overrides
    public abstract string LanguageId { get; }
    public abstract string DefaultLanguageId { get; }
    public abstract int TableCount { get; }
    public abstract string GetTableId(int index);
    public abstract string GetTableName(int index);
    public abstract bool Open(string languageId);
    public abstract void Close();
    #endregion
  }
}
