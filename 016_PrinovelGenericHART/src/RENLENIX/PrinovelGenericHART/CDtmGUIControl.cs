using System.Runtime.InteropServices;
using RENLENIX.Core;

namespace RENLENIX.PrinovelGenericHART
{
	/// <summary>
	/// The DTM's presentation: the control the frame opens for a function with a GUI. It lives in
	/// the DTM's own assembly, where the function manager looks for the function's control.
	/// </summary>
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.None)]
	[Guid(CProjectConstants.CPresentation.ClassId)]
	[ProgId(CProjectConstants.CPresentation.ProgId)]
	public class CDtmGUIControl : CDtmCoreGUIControl
	{
		public CDtmGUIControl()
		{
		}
	}
}
