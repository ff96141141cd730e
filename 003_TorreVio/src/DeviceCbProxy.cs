/*
 * Forwards notifications about a device to its owning Device object through a weak reference, so
 * the proxy never keeps that Device alive. Each handler resolves the reference at call time and
 * drops the notification when the Device has already been collected.
 */
using System;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using std;

namespace TorreVio
{
    unsafe internal class DeviceCbProxy
        : IDisposable
    {
        /// <summary>
        /// Weak so that the Device can be collected while this proxy still exists; Target then
        /// yields null.
        /// </summary>
        System.WeakReference m_parent;
        /// <summary>
        /// Create a loaded instance of this proxy and bind it to the given parent instance.
        /// </summary>
        /// <param name="pParent">The Device instance to bind this proxy to.</param>
        public DeviceCbProxy( Device pParent )
        {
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
            // Exactly one branch runs: explicit disposal takes the managed path, and a false
            // argument takes the unmanaged path.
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
            // Disposal is already complete here, so the runtime skips this object's finalizer.
            GC.SuppressFinalize( this );
        }
        #endregion 

        #region Callback handlers
        public void HandleDeviceInfoChange()
        {
            Device d = m_parent.Target as Device;
            if( d != null )
            {
                d.HandleInfoChangedEvent();
            }
        }

        public unsafe void HandleDeviceEntityListAdd( bc* addedEntityId )
        {
            Device d = m_parent.Target as Device;
            if( d != null )
            {
                d.HandleEntityListAddEvent( addedEntityId );
            }
        }
        #endregion 
    }
}
