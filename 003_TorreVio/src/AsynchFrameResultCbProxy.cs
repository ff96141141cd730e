/*
 * Pairs an integer id with a weak reference to an AsynchFrameResult, so the proxy does not keep
 * that result alive; its Dispose(bool) has an empty body.
 */
using System;

namespace TorreVio
{
	internal class AsynchFrameResultCbProxy : IDisposable
	{
		#region Private Methods
		#endregion
		#region Protected Methods
		protected virtual void Dispose(bool a)
		{
		}
		#endregion
		#region Construction
		public AsynchFrameResultCbProxy(AsynchFrameResult pParent, int id)
		{
			m_parent = new WeakReference(pParent);
			m_id = id;
		}
		#endregion
		#region IDisposable Members
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
		#endregion
		#region Member Variables
		WeakReference m_parent;
		int m_id;
		#endregion
	}
}
