/*
 * Keeps a registry of remote message receivers and pushes events to them over Genuine Channels
 * remoting. ChatServer calls AttachClient and DetachClient, which keep three static parallel lists
 * (nickname, callback URI, object URI key) and add or remove a proxy in this instance's
 * dispatcher. AttachClient also stores each receiver in a static hashtable keyed by its object
 * URI. The SendEventToClient overloads walk the nickname list and, for each index, look up the
 * hashtable entry whose key equals that index's stored object URI before calling
 * FireEventToClient. Client state is static, so every ChatRoom instance sees the same clients.
 */
using System;
using System.Collections;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Lifetime;
using System.Threading;
using Belikov.GenuineChannels.BroadcastEngine;

using Belikov.GenuineChannels;
using EVVETIA.GEN.Tools;

namespace EVVETIA.GEN.GCPublisherSubscriberManager
{
    public class ChatRoom : MarshalByRefObject, IChatRoom
    {
        /// <summary>
        /// Maps each attached receiver's remoting object URI to the receiver reference the client
        /// passed in. AttachClient writes these entries and the send methods only read them.
        /// </summary>
        private static Hashtable _clients = new Hashtable();
        public static ulong SentMessageCount = 0;
        public static ulong ReceivedMessageCount = 0;

        /// <summary>
        /// Dispatches messages to clients (MessageReceivers).
        /// </summary>
        private Dispatcher _dispatcher = new Dispatcher(typeof(IMessageReceiver));

        public delegate object ReceiveMessageEventHandler(string message);

        public delegate object ReceiveMessageDataEventHandler(Byte[] message);

        /// <summary>
        /// Parallel lists: position i of each holds one client's nickname, its callback URI and its
        /// key into _clients. Every insert or removal touches all three so the indexes stay
        /// aligned.
        /// </summary>
        static ArrayList ALNickName = new ArrayList();
        static ArrayList ALReceiverURI = new ArrayList();
        static ArrayList ALStrKey = new ArrayList();

        static int DebuggingLevel = 0;

        /// <summary>
        /// Static logger, replaced each time a ChatRoom is constructed; the send methods log remote
        /// call failures to it.
        /// </summary>
        static LogMessages m_EventLog = null;

        /// <summary>
        /// Constructor.
        /// </summary>
        public ChatRoom()
        {
            _dispatcher.BroadcastCallFinishedHandler += new BroadcastCallFinishedHandler(BroadcastCallFinishedHandler);
            // Makes the dispatcher issue its broadcast calls asynchronously; the handler
            // registered above receives their completion.
            _dispatcher.CallIsAsync = true;
            m_EventLog = new LogMessages("Chat Room");
        }

        private void LogActivityMessage(string msg)
        {
        }

        /// <summary>
        /// Attaches client to the chat room.
        /// </summary>
        /// <param name="iMessageReceiverx">Client we are attaching to the chat room.</param>
        public void AttachClient(IMessageReceiver iMessageReceiverx, string nickname)
        {
            //To correctly compare remote object references we need to cast the clients to the class
            //derived from MBRO (in our case - MessageReceiver). To do this, we need URL of the MessageReceiver at
            //the client side.
            string strReceiverUri = GenuineUtility.FetchCurrentRemoteUri() + "/MessageReceiver.rem";
            // Builds a proxy from the caller's own connection URI instead of using the argument.
            // For example, a caller at URI U yields a proxy for U + "/MessageReceiver.rem".
            IMessageReceiver iMessageReceiver = (IMessageReceiver)Activator.GetObject(typeof(IMessageReceiver), strReceiverUri);

            _dispatcher.Add((MarshalByRefObject)iMessageReceiver);

            // A nickname that is already listed keeps its index and only has its URI and key
            // overwritten, so each nickname holds at most one position; matching is exact and
            // case-sensitive.
            lock (ALNickName)
            {
                bool bAdd = true;
                for (int i = 0; i < ALNickName.Count; i++)
                {
                    if (ALNickName[i].ToString() == nickname)
                    {
                        bAdd = false;
                        ALReceiverURI[i] = strReceiverUri;
                        string strKey1 = RemotingServices.GetObjectUri((MarshalByRefObject)iMessageReceiverx).ToString();
                        ALStrKey[i] = strKey1;
                        break;
                    }
                }
                if (bAdd == true)
                {
                    ALNickName.Add(nickname);
                    ALReceiverURI.Add(strReceiverUri);
                    string strKey2 = RemotingServices.GetObjectUri((MarshalByRefObject)iMessageReceiverx).ToString();
                    ALStrKey.Add(strKey2);
                }
            }

            Monitor.Enter(_clients);
            try
            {
                // Uses the same object URI string stored in ALStrKey, which is how the send
                // methods find the receiver again; re-attaching with the same URI replaces the
                // value.
                _clients[RemotingServices.GetObjectUri((MarshalByRefObject)iMessageReceiverx)] = iMessageReceiverx;
            }
            finally
            {
                Monitor.Exit(_clients);
            }
        }

        /// <summary>
        /// Detaches client from the chat room.
        /// </summary>
        /// <param name="iMessageReceiverx">Client we are detaching from the chat room.</param>
        public void DetachClient(IMessageReceiver iMessageReceiverx, string nickname)
        {
            //To correctly compare remote object references.
            string strReceiverUri = GenuineUtility.FetchCurrentRemoteUri() + "/MessageReceiver.rem";
            // Rebuilds the caller-side proxy the same way AttachClient does, so the dispatcher can
            // find the entry to remove.
            IMessageReceiver iMessageReceiver = (IMessageReceiver)Activator.GetObject(typeof(IMessageReceiver), strReceiverUri);

            _dispatcher.Remove((MarshalByRefObject)iMessageReceiver);

            // Only the first matching nickname is removed; an unknown nickname leaves the lists
            // unchanged, and _clients is not touched here.
            lock (ALNickName)
            for (int i = 0; i < ALNickName.Count; i++)
            {
                if (ALNickName[i].ToString() == nickname)
                {
                    string strReceiverUri1 = ALReceiverURI[i].ToString();
                    ALReceiverURI.Remove(strReceiverUri1);
                    string strKey = ALStrKey[i].ToString();
                    ALStrKey.Remove(strKey);
                    ALNickName.Remove(nickname);
                    break;
                }
            }
        }

        public void SendMessage(string message)
        {
            string strSenderNickname = GenuineUtility.CurrentSession["Nickname"] as string;
        }

		/// <summary>
		/// BroadcastCall called
		/// </summary>
		/// <param name="dispatcher">dispatcher</param>
		/// <param name="message">Original message</param>
		/// <param name="resultCollector">Container of results.</param>
		public void BroadcastCallFinishedHandler(Dispatcher dispatcher, System.Runtime.Remoting.Messaging.IMessage message, ResultCollector resultCollector)
		{
		}


        public void SetDebuggingLevel(int Val)
        {
            DebuggingLevel = Val;
        }

        /// <summary>
        /// Sends EventID to every listed client in list order. An index whose key has no entry in
        /// _clients is skipped silently.
        /// </summary>
        public void SendEventToClient(int EventID)
        {
            try
            {
                // Locks ALNickName before _clients and holds both for the whole loop, so attaches
                // and detaches wait until every remote call has returned.
                lock (ALNickName)
                lock (_clients)
                for (int i = 0; i < ALNickName.Count; i++)
                {
                    string strReceiverUri = ALStrKey[i].ToString();

                    IDictionaryEnumerator _enum = _clients.GetEnumerator();
                    while (_enum.MoveNext())
                    {
                        string strKey = (string)_enum.Key;
                        if (strKey == strReceiverUri)
                        {
                            IMessageReceiver ic = (IMessageReceiver)_enum.Value;
                            try
                            {
                                bool bHId = ic.FireEventToClient(EventID);
                            }
                            catch (Exception ex)
                            {
                                // A failed call drops that client from all three lists, so later
                                // broadcasts skip it; its _clients entry stays.
                                string strKey1 = ALReceiverURI[i].ToString();
                                ALReceiverURI.Remove(strKey1);
                                string strKey2 = ALStrKey[i].ToString();
                                ALStrKey.Remove(strKey2);
                                string strKey3 = ALNickName[i].ToString();
                                ALNickName.Remove(strKey3);
                                // Steps back because the next client has shifted into index i.
                                // Example: with clients A, B and C, a failure at i = 1 removes B,
                                // i becomes 0, the loop raises it to 1, and C is tried next.
                                i--;
                                m_EventLog.LogError("SendEventToClient failed: ", ex);
                            }
                            break;
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }


        /// <summary>
        /// Targets only clients whose nickname matches ClientComputerName, compared in upper case.
        /// A failed remote call here is not caught per client: the outer handler swallows it, the
        /// loop ends, and the client stays listed.
        /// </summary>
        public void SendEventToClient(int EventID, string ClientComputerName)
        {
            try
            {
                lock (ALNickName)
                lock (_clients)
                for (int i = 0; i < ALNickName.Count; i++)
                {
                    if (ALNickName[i].ToString().ToUpper() == ClientComputerName.ToUpper())
                    {
                        string strReceiverUri = ALStrKey[i].ToString();

                        IDictionaryEnumerator _enum = _clients.GetEnumerator();
                        while (_enum.MoveNext())
                        {
                            string strKey = (string)_enum.Key;
                            if (strKey == strReceiverUri)
                            {
                                IMessageReceiver ic = (IMessageReceiver)_enum.Value;
                                ic.FireEventToClient(EventID);
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }

        }

        /// <summary>
        /// Follows the same walk as the EventID overload but forwards any object, and it also logs
        /// errors that reach the outer block.
        /// </summary>
        public void SendEventToClient(object obj)
        {
            try
            {
                lock (ALNickName)
                lock (_clients)
                for (int i = 0; i < ALNickName.Count; i++)
                {
                    string strReceiverUri = ALStrKey[i].ToString();

                    IDictionaryEnumerator _enum = _clients.GetEnumerator();
                    while (_enum.MoveNext())
                    {
                        string strKey = (string)_enum.Key;
                        if (strKey == strReceiverUri)
                        {
                            IMessageReceiver ic = (IMessageReceiver)_enum.Value;
                            try
                            {
                                bool bHId = ic.FireEventToClient(obj);
                            }
                            catch (Exception ex)
                            {
                                string strKey1 = ALReceiverURI[i].ToString();
                                ALReceiverURI.Remove(strKey1);
                                string strKey2 = ALStrKey[i].ToString();
                                ALStrKey.Remove(strKey2);
                                string strKey3 = ALNickName[i].ToString();
                                ALNickName.Remove(strKey3);
                                i--;
                                m_EventLog.LogError("SendEventToClient failed: ", ex);
                            }
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                m_EventLog.LogError("SendEventToClient failed: ", ex);
            }
        }
    }
}
