namespace LANTAVIA.Libraries.Core
{
    public interface IAssemblyInfo
    {
        string Title { get; }
        string Description { get; }
        string Company { get; }
        string Product { get; }
        string Copyright { get; }
        string Version { get; }
        string PublicKeyToken { get; }
        string Culture { get; }
        string FullName { get; }
    }
}
