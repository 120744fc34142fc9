/*
 * Typed clone helpers for dependence tables and for hashtables of dependences. The hashtable
 * helper builds a new table with the same keys and clones each value through the shared clone
 * provider, choosing the helper by the value's runtime type.
 */
using System.Collections;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.ProcessModel
{
    #region CCloneDependTableProvider implementation
    public class CCloneDependTableProvider : LANTAVIA.Libraries.Core.CCloneProvider
    {
        public static CProcessDependTable SelfCloneOf(LANTAVIA.Libraries.Core.ICloneProvider provider, CProcessDependTable original)
        {
            return (CProcessDependTable)LANTAVIA.Libraries.Core.CCloneProvider.SelfCloneOf(provider, original);
        }
    }
    #endregion

    #region CCloneDependHashtableProvider implementation
    public class CCloneDependHashtableProvider : LANTAVIA.Libraries.Core.CCloneProvider
    {
        public static System.Collections.Hashtable SelfCloneOf(LANTAVIA.Libraries.Core.ICloneProvider provider, System.Collections.Hashtable original)
        {
            System.Collections.Hashtable parameters = new System.Collections.Hashtable();

            foreach (DictionaryEntry entry in original)
            {
                // A value whose clone throws is dropped instead of stopping the whole copy.
                try
                {
                    object oSource = entry.Value;
                    object oClone  = null;
                    // Tables are checked before single dependences. Any other value type produces
                    // no clone, so its key is left out of the copy.
                    if (oSource is CProcessDependTable) oClone = CCloneDependTableProvider.SelfCloneOf(provider, (CProcessDependTable)oSource);else
                    if (oSource is CProcessDepend     ) oClone = CCloneDependProvider     .SelfCloneOf(provider, (CProcessDepend     )oSource);

                    if (oClone != null)
                        parameters.Add(entry.Key, oClone);
                }
                catch (System.Exception)
                {
                }
            }

            return parameters;
        }
    }
    #endregion
}
