/*
 * Implements the obsolete IImage by returning the stored timestamp and bitmap fields; disposing
 * releases the wrapped Owl.vg field.
 */
using System;
using System.Drawing;


namespace TorreVio
{
	internal class Image : IImage
	{
		private System.Drawing.Bitmap m_pBitmap;
		private System.DateTime m_imageTimestamp;
		readonly Owl.vg m_pImage;
		#region Private Methods
		#endregion
		#region Protected Methods
		protected virtual void Dispose(bool a)
		{
			if (a) {
				try {
				} finally {
					// Runs only when disposing is true, as it is from the public Dispose; a call
					// with false releases nothing.
					m_pImage.Dispose();
				}
			}
		}
		#endregion
		#region Construction
		#endregion
		#region IImage
		public virtual System.DateTime Timestamp
		{
			get
			{
				return m_imageTimestamp;
			}
		}
		public virtual System.Drawing.Bitmap Bitmap
		{
			get
			{
				return m_pBitmap;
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
