namespace LANTAVIA.Libraries.Core
{
    /// <summary>
    /// Receives the messages of a source compilation (CDynamicAssembly.Compile).
    /// </summary>
    public interface ICompilerOutput
    {
        void WriteLine(string line);
        void WriteLines(string[] lines);
    }
}
