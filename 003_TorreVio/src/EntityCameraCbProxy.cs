/*
 * Relays camera notifications (manual recording state, manual recording errors and motion
 * detection) to an EntityCamera held through the weak reference inherited from EntityCbProxy. Each
 * handler passes the raw string pointers and flags through unchanged, and EntityCamera converts
 * them to managed strings and queues the public event. Disposal runs this class's own cleanup
 * first and then the base class's.
 */
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using std;

namespace TorreVio
{
    unsafe internal class EntityCameraCbProxy
        : EntityCbProxy
    {
        public EntityCameraCbProxy( EntityCamera pParent ) : base( pParent )
        {
        }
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
                // The finally guarantees that the base proxy is disposed even if this class's
                // cleanup throws.
                try
                {
                    ManagedDispose_( );
                }
                finally
                {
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

        #region Callback handlers
        public unsafe void HandleManualRecordStateChange( bc* nvrUuid, bc* deviceId, [MarshalAs( UnmanagedType.U1 )] bool bIsManuallyRecording )
        {
            // The as-cast yields null both when the camera has been collected and when the parent
            // is some other kind of Entity; in either case the notification is dropped.
            EntityCamera c = m_parent.Target as EntityCamera;
            if( c != null )
            {
                c.HandleManualRecordStateChangeEvent( nvrUuid, deviceId, bIsManuallyRecording );
            }
        }

        public unsafe void HandleManualRecordError( bc* nvrUuid, bc* deviceId, [MarshalAs( UnmanagedType.U1 )] bool bIsManuallyRecording, Galrarel.AvgError_t error )
        {
            EntityCamera c = m_parent.Target as EntityCamera;
            if( c != null )
            {
                // The native error code is passed as is, and EntityCamera casts it to AvgError.
                c.HandleManualRecordErrorEvent( nvrUuid, deviceId, bIsManuallyRecording, error );
            }
        }

        public unsafe void HandleMotionDetectedStateChange( bc* nvrUuid, bc* deviceId, [MarshalAs( UnmanagedType.U1 )] bool bIsMotionDetected )
        {
            EntityCamera c = m_parent.Target as EntityCamera;
            if( c != null )
            {
                c.HandleMotionDetectedStateChangeEvent( nvrUuid, deviceId, bIsMotionDetected );
            }
        }

        #endregion 
    }
}
