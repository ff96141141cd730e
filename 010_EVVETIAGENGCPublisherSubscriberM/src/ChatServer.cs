/*
 * Hosts the remoting entry point clients use to join or leave one shared ChatRoom.
 * StartServerThread runs InitializeServer on its own thread. InitializeServer loads the remoting
 * configuration, sets up a self-establishing security session on the "gtcp" channel, and then
 * publishes a new ChatServer as "ChatServer.rem". EnterChatRoom and ExitChatRoom forward to the
 * static GlobalRoom and return it, so every client gets the same room.
 */
using System;
using System.IO;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Lifetime;
using System.Threading;

using Belikov.GenuineChannels;
using Belikov.GenuineChannels.DotNetRemotingLayer;
using Belikov.GenuineChannels.Security;
using Belikov.GenuineChannels.TransportContext;

namespace EVVETIA.GEN.GCPublisherSubscriberManager
{
	/// <summary>
	/// The example of the IChatServer remote object.
	/// Represents an example of chatroom remote object.
	/// </summary>
	public class ChatServer : MarshalByRefObject, IChatServer
    {
        /// <summary>
        /// Created when the class is first used; every ChatServer instance attaches and detaches
        /// clients against this one room.
        /// </summary>
        public static ChatRoom GlobalRoom = new ChatRoom();

        private System.Threading.Thread ServerThreadID;
        private System.Threading.Thread AutomaticSenderThreadID;

        public void ClearActivityLog()
        {
        }

        public static void LogActivityMessage(string msg)
        {
        }

        public void ServerThread()
        {
            InitializeServer();
        }

        /// <summary>
        /// Loops forever with a 10 ms sleep and ends only when StopAutomaticSenderThread aborts it.
        /// </summary>
        public void AutomaticSenderThread()
        {
            while (true)
            {
                Thread.Sleep(10 /*ms*/);
            }
        }

        public void StartAutomaticSenderThread()
        {
            AutomaticSenderThreadID = new Thread(new ThreadStart(this.AutomaticSenderThread));
            AutomaticSenderThreadID.Start();
        }

        public void StopAutomaticSenderThread()
        {
            if (AutomaticSenderThreadID != null)
                AutomaticSenderThreadID.Abort();
        }

        public void StartServerThread()
        {
            // Exceptions thrown by InitializeServer surface on this new thread, not in the caller
            // of StartServerThread.
            ServerThreadID = new Thread(new ThreadStart(this.ServerThread));
            ServerThreadID.Start();
        }

        public void StopServerThread()
        {
            if (ServerThreadID != null)
                ServerThreadID.Abort();
        }

        public void InitializeServer()
        {
            try
            {
                Belikov.GenuineChannels.DotNetRemotingLayer.GenuineGlobalEventProvider.GenuineChannelsGlobalEvent += new GenuineChannelsGlobalEventHandler(GenuineChannelsEventHandler);
                String StrDirName = AppDomain.CurrentDomain.BaseDirectory;
                String StrFileName = Path.Combine(StrDirName, "ATLASGCEMSBROKER.exe.config");
                // The "gtcp" channel fetched next must be defined in this configuration file,
                // otherwise GetChannel returns null.
                RemotingConfiguration.Configure(StrFileName, false);

                //initialize self-establishing security
                // the following line MUST BE INCLUDED for the server!!!
                ITransportContextProvider _iTransportContextProvider = (ITransportContextProvider)ChannelServices.GetChannel("gtcp");
                // Registers a key provider under "/Chat/SES", and the next line makes that name
                // the security session for persistent connections. Both happen before the server
                // object is published.
                _iTransportContextProvider.ITransportContext.IKeyStore.SetKey("/Chat/SES", new KeyProvider_SelfEstablishingSymmetric());
                _iTransportContextProvider.ITransportContext.IParameterProvider[Belikov.GenuineChannels.Parameters.GenuineParameter.SecuritySessionForPersistentConnections] = "/Chat/SES";

                GC.Collect();
                GC.WaitForPendingFinalizers();
                // Publishes a new ChatServer, not this instance, at the well-known URI
                // "ChatServer.rem".
                RemotingServices.Marshal(new ChatServer(), "ChatServer.rem");
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public static void GenuineChannelsEventHandler(Object sender, GenuineEventArgs e)
        {
            if (e.EventType == GenuineEventType.GeneralConnectionReestablishing)
            {
            }
            else
                if (e.EventType == GenuineEventType.GeneralConnectionClosed)
            {
                return;
            }
            else
                if (e.EventType == GenuineEventType.GeneralListenerStarted)
            {
                return;
            }
            else
                if (e.EventType == GenuineEventType.GeneralListenerShutDown)
            {
                return;
            }
        }


        /// <summary>
        /// Registers the caller under its nickname and hands back the shared room so the client can
        /// call it directly.
        /// </summary>
        public IChatRoom EnterChatRoom(IMessageReceiver iMessageReceiver, string nickname)
        {
            GlobalRoom.AttachClient(iMessageReceiver, nickname);
            return GlobalRoom;
        }

        public IChatRoom ExitChatRoom(IMessageReceiver iMessageReceiver, string nickname)
        {
            GlobalRoom.DetachClient(iMessageReceiver, nickname);
            return GlobalRoom;
        }


        /// <summary>
        /// This method overrides LifeTimeService method
        /// in order to make the client object
        /// exist until manual deleting.
        /// </summary>
        /// <returns></returns>
        public override object InitializeLifetimeService()
        {
            ILease lease = (ILease)base.InitializeLifetimeService();
            // Lease properties can only be changed while the lease is Initial; a zero
            // InitialLeaseTime gives the object an infinite lifetime.
            if (lease.CurrentState == LeaseState.Initial)
            {
                // This code configures the lease to never expire
                lease.InitialLeaseTime = TimeSpan.FromMinutes(0);
            }
            return lease;
        }


        public bool Test1()
        {
            return true;
        }
    }
}
