/*
 * Event that reports a system network error by returning EventType.SystemNetworkError from Type;
 * both dispose paths pass the disposing flag unchanged to the EventCategorySystem base.
 */
using System;


namespace TorreVio
{
	internal partial class EventSystemNetworkError : EventCategorySystem, IEventSystemNetworkError
	{
		#region Private Methods
		#endregion
		#region Protected Methods
		protected override void Dispose(bool a)
		{
			if (a) {
				try {
				} finally {
					base.Dispose(true);
				}
			} else {
				try {
				} finally {
					base.Dispose(false);
				}
			}
		}
		#endregion
		#region Construction
		#endregion
		#region IEventSystemNetworkError
		#endregion
		#region 
		public override EventType Type
		{
			get
			{
				return EventType.SystemNetworkError;
			}
		}
		#endregion
	}
}
