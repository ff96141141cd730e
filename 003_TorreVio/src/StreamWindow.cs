/*
 * Extends Stream as an IStreamWindow with its own dispose step. That step is chained so the Stream
 * base is always disposed, with the same flag, after this class's cleanup.
 */
using System.Windows.Forms;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using std;

namespace TorreVio
{
    internal class StreamWindow
        : Stream
        , IStreamWindow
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
            // True means an explicit Dispose call; false is the finalizer-style path.
            if( bDisposing )
            {
                try
                {
                    ManagedDispose_( );
                }
                finally
                {
                    // The finally keeps base disposal running even if the managed cleanup throws.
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
    }
}
