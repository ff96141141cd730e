using System;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using std;

namespace TorreVio
{
    /// <summary>
    /// Base proxy for entity callbacks. Subclasses read m_parent to reach their own entity type.
    /// </summary>
    unsafe internal class EntityCbProxy
        : IDisposable
    {
        /// <summary>
        /// A weak reference ot the parent, part of the revered callback transition
        /// </summary>
        protected System.WeakReference m_parent;
        /// <summary>
        /// Create a loaded instance of this proxy and bind it to the given parent instance.
        /// </summary>
        /// <param name="pParent">The Entity instance to bind this proxy to.</param>
        public EntityCbProxy( Entity pParent )
        {
            // A weak reference lets the Entity be collected even while native code still holds
            // this proxy.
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

        #region Virtual API    
        /// <summary>
        /// Handle a callback from the avsdk which indicates information about the entity has changed. 
        /// The callback raises a public event to notify the client.
        /// </summary>
        public void HandleEntityInfoChange()
        {
            Entity e = m_parent.Target as Entity;
            // Callbacks that arrive after the Entity is collected are ignored.
            if( e != null )
            {
                e.HandleInfoChangedEvent();
            }
        }
        #endregion 
    }
}
