/*
 * Remote contract through which clients join or leave the chat room with their receiver and
 * nickname.
 */
using System.Runtime.Remoting.Lifetime;

namespace EVVETIA.GEN.GCPublisherSubscriberManager
{
	public interface IChatServer
	{
		IChatRoom EnterChatRoom(IMessageReceiver iMessageReceiver, string nickname);
		IChatRoom ExitChatRoom(IMessageReceiver iMessageReceiver, string nickname);
	}
}
