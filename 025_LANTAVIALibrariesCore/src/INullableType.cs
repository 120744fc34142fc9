/*
 * Declares an object with explicit construct and destruct steps and a flag reporting null.
 */
namespace LANTAVIA.Libraries.Core
{
    public interface INullableType
    {
        bool Construct();
        void Destruct();
        bool IsNull { get; }
    }
}
