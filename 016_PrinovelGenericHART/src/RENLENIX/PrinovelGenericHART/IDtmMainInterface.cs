using System.Runtime.InteropServices;

namespace RENLENIX.PrinovelGenericHART
{
	/// <summary>
	/// The COM interface of the DTM's business object. It adds no members of its own: the frame
	/// reaches the DTM through the FDT interfaces.
	/// </summary>
	[ComVisible(true)]
	[Guid(CProjectConstants.CBusiness.InterfaceId)]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface IDtmMainInterface
	{
	}
}
