/*
 * Adds frame grab completion and cancellation to a Stream. Both methods accept an IAsyncResult and
 * act only when it is an AsyncFrameResult. Disposal runs this class's cleanup and then the Stream
 * base's with the same flag.
 */
using System;
using System.Windows.Forms;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using std;

namespace TorreVio
{
    internal class StreamCallback
        : Stream
        , IStreamCallback
    {
        #region Management
        void ManagedDispose_( )
        {
        }

        void UnmanagedDispose_( )
        {
        }

        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose( [MarshalAs( UnmanagedType.U1 )] bool bDisposing )
        {
            if( bDisposing )
            {
                try
                {
                    ManagedDispose_( );
                }
                finally
                {
                    // Placed in finally so that the Stream base is disposed even if this class's
                    // cleanup throws.
                    base.Dispose( true );
                }
            }
            else
            {
                try
                {
                    UnmanagedDispose_( );
                }
                finally
                {
                    base.Dispose( false );
                }
            }
        }
        #endregion 

        #region Frame grab handlers
        public virtual IFrame EndGetFrame( IAsyncResult asyncResult )
        {
            AsyncFrameResult result = asyncResult as AsyncFrameResult;

            // A null or foreign IAsyncResult fails the as-cast and yields a null frame rather than
            // an exception.
            if( result != null )
            {
                return( result.EndInvoke( ) );
            }
            return ( null );
        }

        [return: MarshalAs( UnmanagedType.U1 )]
        public virtual bool CancelGetFrame( IAsyncResult asyncResult )
        {
            AsyncFrameResult result = asyncResult as AsyncFrameResult;

            // Returns whatever SetCancelled reports; any other result type is reported as not
            // cancelled (false).
            if( result != null )
            {
                return ( result.SetCancelled() );
            }
            return ( false );
        }        
        #endregion
    }
}
