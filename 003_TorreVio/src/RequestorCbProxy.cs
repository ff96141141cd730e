/*
 * Binds to a Requestor through a weak reference, so holding this proxy does not keep the Requestor
 * alive. It defines no callback handlers of its own, and its disposal follows the same
 * Dispose(bool) pattern as the other proxies.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using std;

namespace TorreVio
{
    [SuppressMessageAttribute( "Microsoft.Design", "CA1063:ImplementIDisposableCorrectly", Justification = "Nobody is allowed to derive from this class except our internal implementation classes" )]
    unsafe internal class RequestorCbProxy
        : IDisposable
    {
        System.WeakReference m_parent;
        /// <summary>
        /// Create a loaded instance of this proxy and bind it to the given parent instance.
        /// </summary>
        /// <param name="pParent">The Requestor instance to bind this proxy to.</param>
        public RequestorCbProxy( Requestor pParent )
        {
            // Once the Requestor has been collected, Target returns null.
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
            // Explicit disposal takes the managed branch and a call with false takes the unmanaged
            // one; the two never both run.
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
    }
}
