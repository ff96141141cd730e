/*
 * Obsolete image contract that pairs a timestamp with a System.Drawing bitmap; its attribute
 * points callers to the IFrame interfaces.
 */
using System;

namespace TorreVio
{
    [Obsolete( "IImage has been replaced by the IFrame interfaces" )]
    public interface IImage : IDisposable
    {
        System.DateTime Timestamp
        {
            get;
        }

        System.Drawing.Bitmap Bitmap
        {
            get;
        }
    }
}
