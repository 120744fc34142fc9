/*
 * Describes one group from some backing store: once Open is given a group id, subclasses report
 * the group's subgroups and blocks by index. FillBlockTable walks the blocks of the open group,
 * drops entries with an empty name or type after logging an error, and adds only those the block
 * definition calls control blocks, keyed by group id, block name and block id. Callers such as
 * CProcessGroupTable call Open, then FillBlockTable, then Close for each group.
 */
namespace LANTAVIA.Libraries.ProcessModel
{
  using LANTAVIA.Libraries.Core;
  using LANTAVIA.Libraries.EventLog;

  public abstract class CProcessGroupDesc
  { 
    public abstract bool Open ( 
        string groupId
      );

    public abstract string GroupType        {  get; }
    public abstract bool IsRoot             {  get; }

    public abstract string GroupID          {  get; }
    public abstract string GroupName        {  get; }

    public abstract int    GroupCount       {  get; }
    public abstract string GetGroupID   ( int index );
    public abstract string GetGroupName ( int index );

    public abstract int    BlockCount   { get; }
    public abstract string GetBlockId   ( int index );
    public abstract string GetBlockName ( int index );
    public abstract string GetBlockType ( int index );

    public CProcessGroupDesc ()
    {
    }

    public static bool CheckBlock ( string groupId, string blockName, string blockType )
    {
      // Both name and type must be non-empty; the block id is not checked.
      if ( blockName != string.Empty && blockType != string.Empty ) return true;

      CTraceLog.TraceError
      ( 
          "Invalid entry in Group {0} found Block ({1}, {2})",
          groupId, blockName, blockType
      );
      return false;
    }

    /// <summary>
    /// Always returns true; invalid and non-control blocks are skipped without failing the call.
    /// </summary>
    public bool FillBlockTable ( CProcessBlockDef blockDef, CProcessBlockTable blockTable )
    {
      string groupId = GroupID;

      for ( int index = 0; index < BlockCount; index ++ )
      {
        string blockName = GetBlockName ( index );
        string blockId   = GetBlockId   ( index );
        string blockType = GetBlockType ( index );

        if ( ! CheckBlock ( groupId, blockName, blockType ) ) continue;

        if ( blockDef.IsControl ( blockType ) )
        {
          blockTable.AddBlockInfo ( new CProcessKey ( groupId, blockName, blockId ), blockType );
        }
      }
      return true;
    }

    public virtual void Close ()
    {
    }

    public virtual ICloneProvider CloneProvider
    { // Get Iclone provider 
      get 
      { 
        // No clone provider unless a subclass supplies one.
        return null; 
      }
    }
  };
}
