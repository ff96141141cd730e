/*
 * Declares a one-method contract for sending a wireless command message within an authenticated
 * session.
 */
using EVVETIA.EPLEX.BLayer.EPLEXTools;

namespace EVVETIA.Wireless.BLayer.ServerInterface
{
	#region Wireless Command interface

	public interface IWirelessCommandInterface
	{
		bool    SendCommand(
			CSessionAuthenticationInfo authInfo,
			CWirelessCommandMessage inCommand);
	}
	#endregion
}
