/*
 * Declares an object that clones itself through a provider and can resume cloning at a re-entry
 * point.
 */
namespace LANTAVIA.Libraries.Core
{
    public interface ICloneSource
    {
        ICloneSource SelfClone(ICloneProvider provider);
        bool Resume(ICloneReEntryPoint reEntryPoint, ICloneSource original, ICloneProvider provider);
    }
}
