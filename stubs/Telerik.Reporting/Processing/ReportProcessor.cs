// Stand-in for Telerik Reporting's processor (Telerik.Reporting.Processing: ReportProcessor, RenderingResult, ReportProcessingException).
using System;
using System.Collections;

namespace Telerik.Reporting.Processing
{
    public class ReportProcessingException : Exception
    {
        public ReportProcessingException(string message) : base(message) { }
        public ReportProcessingException(string message, Exception inner) : base(message, inner) { }
    }

    public class RenderingResult
    {
        internal RenderingResult(byte[] documentBytes) { DocumentBytes = documentBytes; }

        public byte[] DocumentBytes { get; }
    }

    /// <summary>Processes a report with its data and renders it; "PDF" is the one format of the stand-in (text only, no images or charts).</summary>
    public class ReportProcessor
    {
        public RenderingResult RenderReport(string format, ReportSource reportSource, Hashtable deviceInfo)
        {
            if (!string.Equals(format, "PDF", StringComparison.OrdinalIgnoreCase))
                throw new ReportProcessingException("The rendering format '" + format + "' is not available; only PDF is.");
            var pages = ReportEngine.Render(reportSource);
            return new RenderingResult(PdfWriter.Write(pages));
        }
    }
}
