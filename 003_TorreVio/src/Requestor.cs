/*
 * Delivers image request results to subscribers of ResultFrameReceived, an event backed by the
 * m_frameEvent field. RaiseQueryResultFrameEventGuiT_ forwards a request id, error and frame to
 * raise_ResultFrameReceived. That method passes the frame to the subscribers, or disposes it when
 * there are none. Explicit disposal goes through ManagedDispose_, which itself calls
 * UnmanagedDispose_, so both disposal paths end in UnmanagedDispose_.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using std;

namespace TorreVio
{
    [SuppressMessageAttribute( "Microsoft.Design", "CA1063:ImplementIDisposableCorrectly", Justification = "Nobody is allowed to derive from this class except our internal implementation classes" )]
    unsafe internal partial class Requestor
        : IRequestor
    {
        #region Management
        private RequestResultFrameHandler m_frameEvent;
        private RequestorCbProxy m_pCbProxy;
        private RequestorNativeImpl* m_pNativeImpl = null;
        #region Disposal
        void ManagedDispose_( )
        {
            UnmanagedDispose_( );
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
        #endregion 

        #region Image request notifications
        public virtual event RequestResultFrameHandler ResultFrameReceived
        {
            add
            {
                // Delegate.Combine on a null field yields just the new handler. Delegate.Remove of
                // the last handler sets the field back to null, which raise_ResultFrameReceived
                // treats as having no subscribers.
                m_frameEvent = (RequestResultFrameHandler)Delegate.Combine( m_frameEvent, value );
            }
            remove
            {
                m_frameEvent = (RequestResultFrameHandler)Delegate.Remove( m_frameEvent, value );
            }
        }

        protected virtual void raise_ResultFrameReceived( UInt32 requestId, AvgError error, IFrame frame )
        {
            RequestResultFrameHandler ev = m_frameEvent;
            if( ev != null )
            {
                ev( requestId, error, frame );
            }
            else if( frame != null )
            {
                // Ownership of the frame passes to the subscribers when there are any. With none,
                // the frame is released here instead of being left undisposed.
                frame.Dispose( );
            }
        }
        #endregion
        #region GUI thread entry points
        private delegate void RaiseQueryResultFrameEventDelegate_( UInt32 requestId, AvgError error, IFrame image );
        private void RaiseQueryResultFrameEventGuiT_( UInt32 requestId, AvgError error, IFrame frame )
        {
            raise_ResultFrameReceived( requestId, error, frame );
        }
        #endregion 

     }
}
