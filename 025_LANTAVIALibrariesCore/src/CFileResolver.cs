using System;
using System.IO;

namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// Finds a file in an ordered list of folders. Find returns the index of the next folder,
  /// from a start index on, that holds the file; Path builds the file's path in that folder.
  /// </summary>
  public class CFileResolver
  {
    private string[] m_Folders = new string[0];

    #region ctor
    public CFileResolver(params string[] folders)
    {
      if (folders != null)
        m_Folders = folders;
    }
    #endregion

    public int Find(int start, string file)
    {
      for (int i = Math.Max(start, 0); i < m_Folders.Length; i++)
        if (File.Exists(Path(i, file)))
          return i;
      return -1;
    }
    public string Path(int index, string file)
    {
      if ((index < 0) || (index >= m_Folders.Length))
        return string.Empty;
      return System.IO.Path.Combine(m_Folders[index], file);
    }
  }
}
