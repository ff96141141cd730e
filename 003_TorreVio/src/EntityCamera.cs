using System;
using std;
using System.Windows.Forms;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace TorreVio
{
    /// <summary>
    /// Converts native camera notifications into managed strings and raises the matching events on
    /// the UI thread.
    /// </summary>
    [SuppressMessage( "Microsoft.Naming", "CA1710:IdentifiersShouldHaveCorrectSuffix", MessageId = "Collection" )]
    unsafe internal class EntityCamera
        : Entity
        , IEntityCamera
    {
        #region Management
        [SuppressMessage( "Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors" )]
        void ManagedDispose_( )
        {
        }

        [SuppressMessage( "Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors" )]
        void UnmanagedDispose_( )
        {
        }

        [SuppressMessage( "Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors" )]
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
                    // The finally makes sure base.Dispose runs even if this class's managed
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

        #region Notification management and delegates
        /// <summary>
        /// Subscribe to this event to be notified when manual recording starts or stops on a device.
        /// </summary>
        [field: NonSerialized]
        public virtual event ManualRecordStateChangeHandler ManualRecordStateChange;

        protected virtual void raise_ManualRecordStateChange( System.String value0, System.String value1, [MarshalAs( UnmanagedType.U1 )] System.Boolean value2 )
        {
            // The handler is read into a local before the null check, so an unsubscribe racing on
            // another thread cannot make the call use null.
            ManualRecordStateChangeHandler ev = ManualRecordStateChange;
            if( ev != null )
            {
                ev( value0, value1, value2 );
            }
        }

        /// <summary>
        /// Get notified when manual recording stops on a device due to SDK user license expiration or overrun
        /// </summary>
        [field: NonSerialized]
        public virtual event ManualRecordErrorHandler ManualRecordError;

        protected virtual void raise_ManualRecordError( System.String value0, System.String value1, [MarshalAs( UnmanagedType.U1 )] System.Boolean value2, AvgError value3 )
        {
            ManualRecordErrorHandler ev = ManualRecordError;
            if( ev != null )
            {
                ev( value0, value1, value2, value3 );
            }
        }

        /// <summary>
        /// Get notified when motion detection state changes on a device.
        /// </summary>
        [field: NonSerialized]
        public virtual event MotionDetectedStateChangeHandler MotionDetectedStateChange;

        protected virtual void raise_MotionDetectedStateChange( System.String value0, System.String value1, [MarshalAs( UnmanagedType.U1 )] System.Boolean value2 )
        {
            MotionDetectedStateChangeHandler ev = MotionDetectedStateChange;
            if( ev != null )
            {
                ev( value0, value1, value2 );
            }
        }
        #endregion 

        #region Properties
        /// <summary>
        /// The current kind of entity: Folder, Sequence, Option, Site, or Camera.
        /// </summary>
        public override EntityType Type
        {
            get
            {
                return EntityType.Camera;
            }
        }
        #endregion 

        #region Callback handlers
        /// <summary>
        /// Handler for internal notifications that manual recording has started or stopped on a device.
        /// </summary>
        public unsafe void HandleManualRecordStateChangeEvent( bc* nvrUuid, bc* deviceId, [MarshalAs( UnmanagedType.U1 )] bool bIsManuallyRecording )
        {
            // The native strings are converted on the callback thread, before BeginInvoke. The
            // native pointers may no longer be valid when the UI thread runs the queued call.
            object[] args = new object[]
            {
                StringOps.StdStringToSystemString( nvrUuid ),
                StringOps.StdStringToSystemString( deviceId ),
                bIsManuallyRecording
            };
            // BeginInvoke returns at once. The delegate type must match the GUI-thread method's
            // signature, and args must match its parameters in order and count.
            Invoker.BeginInvoke(
                new ManualRecordStateChangeHandler( RaiseManualRecordStateChangeEventGuiT_ ),
                args
            );
        }

        /// <summary>
        /// Handler for internal notifications that manual recording has stopped on a device due to an error.
        /// </summary>
        public unsafe void HandleManualRecordErrorEvent( bc* nvrUuid, bc* deviceId, [MarshalAs( UnmanagedType.U1 )] bool bIsManuallyRecording, Galrarel.AvgError_t error )
        {
            // The error is cast to the managed AvgError here, so handlers never see the native
            // type.
            object[] args = new object[]
            {
                StringOps.StdStringToSystemString( nvrUuid ),
                StringOps.StdStringToSystemString( deviceId ),
                bIsManuallyRecording,
                (AvgError)error,
            };
            Invoker.BeginInvoke(
                new ManualRecordErrorHandler( RaiseManualRecordErrorEventGuiT_ ),
                args
            );
        }

        /// <summary>
        /// Handler for internal notifications that motion detection state has changed on a device.
        /// </summary>
        public unsafe void HandleMotionDetectedStateChangeEvent( bc* nvrUuid, bc* deviceId, [MarshalAs( UnmanagedType.U1 )] bool bIsMotionDetected )
        {
            // Same order as the handler's parameters: NVR uuid, device id, motion flag.
            object[] args = new object[]
            {
                StringOps.StdStringToSystemString( nvrUuid ),
                StringOps.StdStringToSystemString( deviceId ),
                bIsMotionDetected
            };
            // The UI thread raises the events for a camera in the order they were queued here.
            Invoker.BeginInvoke(
                new MotionDetectedStateChangeHandler( RaiseMotionDetectedStateChangeEventGuiT_ ),
                args
            );
        }
        #endregion 

        #region GUI thread entry points
        /// <summary>
        /// Runs on the Invoker's thread and raises ManualRecordStateChange with the strings
        /// converted earlier.
        /// </summary>
        void RaiseManualRecordStateChangeEventGuiT_( String nvrUuid, String deviceId, [MarshalAs( UnmanagedType.U1 )] bool bIsManuallyRecording )
        {
            // These are kept on the stack while the handlers are invoked so they remain valid as long as 
            // they need to. If the handler keeps a reference to these objects they remain valid.
            raise_ManualRecordStateChange( nvrUuid, deviceId, bIsManuallyRecording );
        }

        void RaiseManualRecordErrorEventGuiT_( String nvrUuid, String deviceId, [MarshalAs( UnmanagedType.U1 )] bool bIsManuallyRecording, AvgError error )
        {
            // These are kept on the stack while the handlers are invoked so they remain valid as long as 
            // they need to. If the handler keeps a reference to these objects they remain valid.
            raise_ManualRecordError( nvrUuid, deviceId, bIsManuallyRecording, error );
        }

        void RaiseMotionDetectedStateChangeEventGuiT_( String nvrUuid, String deviceId, [MarshalAs( UnmanagedType.U1 )] bool bIsMotionDetected )
        {
            // These are kept on the stack while the handlers are invoked so they remain valid as long as 
            // they need to. If the handler keeps a reference to these objects they remain valid.
            raise_MotionDetectedStateChange( nvrUuid, deviceId, bIsMotionDetected );
        }
        #endregion
    }
}
