namespace LANTAVIA.Libraries.Core
{
    /// <summary>
    /// Marks the point at which an object whose cloning is in progress resumes when the
    /// clone provider meets it again on a cycle of the object graph.
    /// </summary>
    public interface ICloneReEntryPoint
    {
    }
}
