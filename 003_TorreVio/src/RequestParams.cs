/*
 * Holds the parameters of a frame request: which device, NVR and data store to query, whether to
 * take live video or a stored time, and the size and aspect handling of the returned frame. Each
 * property is a plain get/set over a private field with a default value. Disposal follows the
 * standard pattern of a public Dispose calling a virtual Dispose(bool).
 */
using System;
using System.Runtime.InteropServices;
using System.Drawing;
using System.Runtime.ExceptionServices;

namespace TorreVio
{
    public class RequestParams : IDisposable
    {

        #region Protected data members
        private string m_entityId = null;
        private string m_nvrUuid = null;
        private string m_dataStoreUuid = null;

        /// <summary>
        /// Requests start out live, and the timestamp fields start at new DateTime(), which equals
        /// DateTime.MinValue.
        /// </summary>
        private bool m_bLive = true;
        private DateTime m_timestamp = new DateTime();
        /// <summary>
        /// Defaults to matching the closest available timestamp.
        /// </summary>
        private QueryMatch m_timestampRoundMode = QueryMatch.Closest;
        private DateTime m_timestampMin = new DateTime();
        private DateTime m_timestampMax = new DateTime();
        /// <summary>
        /// The maximum resolution of the frame to be returned
        /// </summary>
        private Size m_resolution;

        /// <summary>
        /// If true, corrects the frame returned by the querier for aspect ratio
        /// </summary>
        private bool m_bAspectCorrected;
        #endregion


        private void ReleaseManaged()
        {
        }

        private void ReleaseUnmanaged()
        {
        }


        #region Public Properties
        public string DeviceId { get { return m_entityId; } set { m_entityId = value; } }
        public string NvrUuid { get { return m_nvrUuid; } set { m_nvrUuid = value; } }
        public string DataStoreUuid { get { return m_dataStoreUuid; } set { m_dataStoreUuid = value; } }

        public bool Live
        {
            // U1 marshals the bool as a single byte instead of the default four-byte Win32 BOOL,
            // so native callers read one byte.
            [return: MarshalAs(UnmanagedType.U1)]
            get { return m_bLive; }
            [param: MarshalAs(UnmanagedType.U1)]
            set { m_bLive = value; }
        }
        public DateTime Timestamp { get { return m_timestamp; } set { m_timestamp = value; } }
        public QueryMatch TimestampRoundMode { get { return m_timestampRoundMode; } set { m_timestampRoundMode = value; } }
        public DateTime TimestampMin { get { return m_timestampMin; } set { m_timestampMin = value; } }
        public DateTime TimestampMax { get { return m_timestampMax; } set { m_timestampMax = value; } }

        public Size Resolution { get { return m_resolution; } set { m_resolution = value; } }
        
        public bool AspectCorrected
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return m_bAspectCorrected; }
            [param: MarshalAs(UnmanagedType.U1)]
            set { m_bAspectCorrected = value; }
        }
        #endregion


        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // A true value means an explicit Dispose() call; false is the finalizer path, where
            // other managed objects must not be touched.
            if (disposing)
            {
                this.ReleaseManaged();
                return;
            }
            else
            {
                this.ReleaseUnmanaged();
                return;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            // Tells the garbage collector not to run a finalizer for this object once it has been
            // disposed explicitly.
            GC.SuppressFinalize(this);
        }
    }
}
