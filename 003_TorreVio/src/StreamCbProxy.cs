using System;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using std;

namespace TorreVio
{
    unsafe internal class StreamCbProxy
        : IDisposable
    {
        /// <summary>
        /// A weak pointer to the parent, part of the revised call back transition
        /// </summary>
        protected System.WeakReference m_parent;
        /// <summary>
        /// Create a loaded instance of this proxy and bind it to the given parent instance.
        /// </summary>
        /// <param name="pParent">The Stream instance to bind this proxy to.</param>
        public StreamCbProxy( Stream pParent )
        {
            // A weak reference stops native code's hold on the proxy from keeping the Stream
            // alive.
            m_parent = new WeakReference( pParent );
        }

        #region Management
        void ManagedDispose_( )
        {
        }

        void UnmanagedDispose_( )
        {
        }


        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose( [MarshalAs( UnmanagedType.U1 )] bool bDisposing )
        {
            if( bDisposing )
            {
                ManagedDispose_( );
            }
            else
            {
                UnmanagedDispose_( );
            }
        }

        public void Dispose( )
        {
            Dispose( true );
            GC.SuppressFinalize( this );
        }
        #endregion 

        #region Callback adapters
        /// <summary>
        /// Both audio callbacks are dropped if the Stream has already been collected.
        /// </summary>
        public void HandleStreamAudioAvailable()
        {
            Stream s = m_parent.Target as Stream;
            if( s != null )
            {
                s.HandleAudioAvailableEvent();
            }
        }

        public void HandleStreamAudioOutAvailable()
        {
            Stream s = m_parent.Target as Stream;
            if( s != null )
            {
                s.HandleAudioOutAvailableEvent();
            }
        }
        #endregion 
    }
}
