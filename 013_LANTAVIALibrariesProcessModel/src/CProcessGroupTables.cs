/*
 * Abstract lookup that returns a group table by name.
 */
namespace LANTAVIA.Libraries.ProcessModel
{
  public abstract class CProcessGroupTables
  { 
    public abstract CProcessGroupTable GetGroupTable ( string name );

    public CProcessGroupTables ()
    {
    }
  }
}
