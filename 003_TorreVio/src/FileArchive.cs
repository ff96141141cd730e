/*
 * Adds an InfoChanged event to a DataStore and raises it indirectly. HandleInfoChangedEvent posts
 * RaiseInfoChangedEventGuiT_ through Invoker.BeginInvoke, which then calls raise_InfoChanged.
 * Disposal runs this class's cleanup and then disposes the DataStore base with the same flag.
 */
using System;
using System.Windows.Forms;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace TorreVio
{
    [SuppressMessage( "Microsoft.Naming", "CA1710:IdentifiersShouldHaveCorrectSuffix", MessageId = "Collection" )]
    internal class FileArchive
        : DataStore
        , IFileArchive
    {
        #region Management
        void ManagedDispose_( )
        {
        }

        void UnmanagedDispose_( )
        {
        }
        #endregion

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
                    // Placed in finally so that the base DataStore is released even if the cleanup
                    // above throws.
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

        #region Notification management and delegates
        [field: NonSerialized]
        public virtual event VoidHandler InfoChanged;

        protected virtual void raise_InfoChanged( )
        {
            // Reading the delegate once into a local keeps the null check and the call on the same
            // subscriber list, even if a handler is removed in between.
            VoidHandler ev = InfoChanged;
            if( ev != null )
            {
                ev( );
            }
        }

        public void HandleInfoChangedEvent( )
        {
            Invoker.BeginInvoke( new MethodInvoker( RaiseInfoChangedEventGuiT_ ) );
        }

        void RaiseInfoChangedEventGuiT_( )
        {
            raise_InfoChanged( );
        }
        #endregion 
    }
}
