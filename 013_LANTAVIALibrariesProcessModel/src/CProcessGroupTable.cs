/*
 * Lists groups of a named table by index and feeds their blocks into a block table. FillBlockTable
 * reuses one group description, opening each group by id, filling from it and closing it in turn.
 */
namespace LANTAVIA.Libraries.ProcessModel
{
  public abstract class CProcessGroupTable
  { 
    protected string m_Name = string.Empty;
    public abstract bool Open ();

    private CProcessGroupTable()
    {
    }

    public CProcessGroupTable ( string name )
    {
      m_Name = name;
    }

    public string Name
    {
      get { return m_Name; }
    }

    public abstract int GroupCount {  get; }

    public abstract string GetGroupId   ( int index );
    public abstract string GetGroupName ( int index );
    public abstract string GetGroupType ( int index );

    public virtual void Close ()
    {
    }

    public virtual bool FillBlockTable 
      ( 
        CProcessGroupDesc groupDesc, 
        CProcessBlockDef  blockDef, 
        CProcessBlockTable blockTable
      )
    { // Read control blocks 

      int count  = GroupCount;
      // An empty table is the only case that returns false.
      if ( count == 0 ) return false;

      for ( int index = 0; index < count; index ++ )
      {
        string groupId = GetGroupId ( index );

        if ( ! groupDesc.Open ( groupId ) )
        { // Open failed, group is not available

          // Close is not called for a group that failed to open.
          continue;
        }

        groupDesc.FillBlockTable ( blockDef, blockTable );
        groupDesc.Close ();
      }
      return true;
    }
  };
}
