/*
 * Tracks one asynchronous operation that yields an IFrame, through the standard IAsyncResult
 * contract. A producer calls SetAsCompletedResult, or SetAsCompleted with an exception. That
 * records the outcome, moves an interlocked state from pending to completed, signals the wait
 * event if one exists and passes the user callback to Invoker.BeginInvoke. A consumer calls
 * EndInvoke, which waits on AsyncWaitHandle until completion, then rethrows the stored exception
 * or returns the frame.
 */
using System;
using System.Threading;

namespace TorreVio
{
	internal partial class AsynchFrameResult : IAsyncResult, IDisposable
	{
		#region Members
		private delegate void FrameResultHandler( IFrame frame, bool completedSynchronously );
		private AsyncCallback m_asyncCallback = null;
		private object m_asyncState = null;
		/// <summary>
		/// Holds one of the three completedState_ values and is read only through Interlocked or
		/// VolatileRead, so IsCompleted sees completion made on another thread.
		/// </summary>
		private int m_completedState = completedState_pending;
		private ManualResetEvent m_asyncWaitHandle = null;
		private Exception m_exception = null;
		private IFrame m_result;
		private static int completedState_pending = 0;
		private static int completedState_completedSynchronously = 1;
		private static int completedState_completedAsynchronously = 2;
		private AsynchFrameResultCbProxy m_pCbProxy = null;
		#endregion
		#region Public Methods
		public void SetAsCompleted(Exception exception, bool completedSynchronously)
		{
			m_exception = exception;
			int newValue = completedSynchronously ? completedState_completedSynchronously : completedState_completedAsynchronously;
			// The check follows the exchange: a first asynchronous call turns 0 into 2, and a
			// second call then sees old value 2 and throws.
			int old = Interlocked.Exchange(ref m_completedState, newValue);

			if (old != completedState_pending)
			{
				throw new InvalidOperationException("Only allowed to set the result once");
			}

			// Copied to a local so that EndInvoke clearing the field cannot cause a null
			// dereference between the check and Set.
			ManualResetEvent mre = m_asyncWaitHandle;
			if (mre != null)
			{
				mre.Set();
			}

			if (m_asyncCallback != null)
			{
				Invoker.BeginInvoke(new VoidHandler(MakeCallback_));
			}
		}
		public void SetAsCompletedResult(IFrame frame, bool completedSynchronously)
		{
			// The frame is stored before completion is signalled, so any waiter released by
			// SetAsCompleted already sees it.
			System.Object old = Interlocked.CompareExchange(ref m_result, frame, null);

			if (old != null)
			{
				throw new InvalidOperationException("Only allowed to set the result once");
			}
			
			SetAsCompleted(null, completedSynchronously);
		}

		public IFrame EndInvoke()
		{
			if (!IsCompleted)
			{
				// Blocks until SetAsCompleted signals; the handle is then closed and cleared
				// because this object no longer waits on it.
				AsyncWaitHandle.WaitOne();
				AsyncWaitHandle.Close();
				m_asyncWaitHandle = null;
			}

			Exception ep = m_exception;
			if (ep != null)
				throw ep;

			object result = m_result;
			return Thread.VolatileRead(ref result) as IFrame;
		}
		#endregion
		#region Structors

		#endregion
		#region Locals
		private unsafe AsynchFrameResultNativeImpl* m_pNativeImpl;
		#endregion

		private void MakeCallback_()
		{
			m_asyncCallback( this);
		}
		#region IAsyncResult
		public virtual object AsyncState
		{
			get
			{
				return m_asyncState;
			}
		}

		public virtual bool CompletedSynchronously
		{
			get
			{
				return Thread.VolatileRead(ref m_completedState) == completedState_completedSynchronously;
			}
		}

		public virtual WaitHandle AsyncWaitHandle
		{
			get
			{
				if (m_asyncWaitHandle == null)
				{
					// Sampled before the event is created, so the event starts signalled if the
					// operation has already finished.
					bool done = IsCompleted;
					ManualResetEvent mre = new ManualResetEvent(done);
					if (Interlocked.CompareExchange(ref m_asyncWaitHandle, mre, null) != null)
					{

						// Another thread created this object's event; dispose the event we just created
						mre.Close();
					}
					else
					{
						// Ensure that the mr event eventually gets set
						if (!done && IsCompleted)
						{
							m_asyncWaitHandle.Set();
						}
					}
				}

				return m_asyncWaitHandle;
			}
		}

		public virtual bool IsCompleted
		{
			get
			{
				return Thread.VolatileRead(ref m_completedState) != completedState_pending;
			}
		}
		#endregion
		#region Protected Methods
		protected virtual void Dispose(bool a)
		{
			if (a) {
				this.DisposeManaged();
			} else {
				this.DisposeUnmanaged();
			}
		}
		#endregion
		#region IDisposable Members
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
		#endregion
	}
}
