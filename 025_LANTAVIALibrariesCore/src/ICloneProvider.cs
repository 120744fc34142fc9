/*
 * Declares the bookkeeping side of cloning, pairing originals with their clones and reporting a
 * tri-state cloned status. It also holds clones still being built, together with a re-entry point,
 * until they are deregistered.
 */
namespace LANTAVIA.Libraries.Core
{
    public interface ICloneProvider
    {
        CTriState IsCloned(ICloneSource original);
        bool Register(ICloneSource original, ICloneSource clone);
        ICloneSource SelfCloneOf(ICloneSource original);
        bool RegisterInProgress(ICloneSource original, ICloneSource clone, ICloneReEntryPoint reEntryPoint);
        bool DeregisterInProgress(ICloneSource original);
    }
}
