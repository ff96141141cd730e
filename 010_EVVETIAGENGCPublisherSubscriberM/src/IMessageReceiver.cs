/*
 * Client-side callback the server invokes to push an event object.
 */
using System.Runtime.Remoting.Lifetime;

namespace EVVETIA.GEN.GCPublisherSubscriberManager
{
	public interface IMessageReceiver
	{
		bool FireEventToClient(object obj);
	}
}
