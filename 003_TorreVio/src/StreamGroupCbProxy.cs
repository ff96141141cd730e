using std;
using System;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace TorreVio
{
    /// <summary>
    /// Forwards native stream-group callbacks while the StreamGroup is still alive.
    /// </summary>
    unsafe internal class StreamGroupCbProxy
        : IDisposable
    {
        protected System.WeakReference m_parent;
        /// <summary>
        /// Create a loaded instance of this proxy and bind it to the given parent instance.
        /// </summary>
        /// <param name="pParent">The StreamGroup instance to bind this proxy to.</param>
        public StreamGroupCbProxy( StreamGroup pParent )
        {
            // A weak reference keeps the proxy from extending the StreamGroup's lifetime.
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

        #region Unmanaged notifications
        /// <summary>
        /// Handles the SDK notification that the stream group info has changed.
        /// </summary>
        public void HandleStreamGroupInfoChange()
        {
            StreamGroup sg = m_parent.Target as StreamGroup;
            // If the group has already been collected, the info-change callback is ignored.
            if( sg != null )
            {
                sg.HandleInfoChangedEvent();
            }
        }

        /// <summary>
        /// Handles the SDK notification that the stream groups time has changed.
        /// </summary>
        public void HandleStreamGroupTimeChange()
        {
            StreamGroup sg = m_parent.Target as StreamGroup;
            // If the group has already been collected, the time-change callback is ignored.
            if( sg != null )
            {
                sg.HandleTimeChangedEvent();
            }
        }
        #endregion 
    }
}
