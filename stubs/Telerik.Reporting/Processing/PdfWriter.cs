// Stand-in for Telerik Reporting's PDF rendering extension: writes a plain PDF 1.4 with the report's text in Helvetica.
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace Telerik.Reporting.Processing
{
    internal static class PdfWriter
    {
        // Characters of WinAnsiEncoding outside Latin-1, each followed by its code.
        private const string WinAnsiExtra = "€\u0080‚\u0082ƒ\u0083„\u0084…\u0085†\u0086‡\u0087ˆ\u0088‰\u0089Š\u008A‹\u008BŒ\u008CŽ\u008E‘\u0091’\u0092“\u0093”\u0094•\u0095–\u0096—\u0097˜\u0098™\u0099š\u009A›\u009Bœ\u009Cž\u009EŸ\u009F";

        internal static byte[] Write(List<RenderedPage> pages)
        {
            var objects = new List<string>
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                null,
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"
            };
            var kids = new StringBuilder();
            foreach (var page in pages)
            {
                var content = new StringBuilder();
                foreach (var f in page.Fragments)
                {
                    double baseline = page.Height - f.Y - f.Size;
                    content.Append("BT /F1 ").Append(Num(f.Size)).Append(" Tf ").Append(Num(f.X)).Append(' ').Append(Num(baseline))
                        .Append(" Td (").Append(Escape(f.Text)).Append(") Tj ET\n");
                }
                int pageNumber = objects.Count + 1;
                kids.Append(pageNumber).Append(" 0 R ");
                objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " + Num(page.Width) + " " + Num(page.Height) + "] " +
                            "/Resources << /Font << /F1 3 0 R >> >> /Contents " + (pageNumber + 1) + " 0 R >>");
                objects.Add("<< /Length " + content.Length + " >>\nstream\n" + content + "endstream");
            }
            objects[1] = "<< /Type /Pages /Kids [" + kids.ToString().TrimEnd() + "] /Count " + pages.Count + " >>";

            var output = new MemoryStream();
            var offsets = new List<long>();
            void Put(string s)
            {
                var bytes = Encoding.ASCII.GetBytes(s);
                output.Write(bytes, 0, bytes.Length);
            }
            Put("%PDF-1.4\n");
            output.Write(new byte[] { 0x25, 0xE2, 0xE3, 0xCF, 0xD3, 0x0A }, 0, 6);
            for (int i = 0; i < objects.Count; i++)
            {
                offsets.Add(output.Position);
                Put((i + 1) + " 0 obj\n" + objects[i] + "\nendobj\n");
            }
            long xref = output.Position;
            var table = new StringBuilder("xref\n0 " + (objects.Count + 1) + "\n0000000000 65535 f \n");
            foreach (var offset in offsets) table.Append(offset.ToString("D10", CultureInfo.InvariantCulture)).Append(" 00000 n \n");
            table.Append("trailer\n<< /Size ").Append(objects.Count + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
            Put(table.ToString());
            return output.ToArray();
        }

        private static string Num(double value) => value.ToString("0.##", CultureInfo.InvariantCulture);

        /// <summary>A PDF string body in WinAnsiEncoding, with every byte outside printable ASCII written as an octal escape.</summary>
        private static string Escape(string text)
        {
            var sb = new StringBuilder();
            foreach (char c in text)
            {
                int code;
                if (c < 0x80 || (c >= 0xA0 && c <= 0xFF)) code = c;
                else
                {
                    int at = WinAnsiExtra.IndexOf(c);
                    // A character outside WinAnsiEncoding prints as '?' here, and a control
                    // character prints as a space. Telerik's PDF rendering embeds fonts, so such
                    // text keeps its own glyphs.
                    code = at >= 0 && at % 2 == 0 ? WinAnsiExtra[at + 1] : '?';
                }
                if (code == '(' || code == ')' || code == '\\') sb.Append('\\').Append((char)code);
                else if (code < 0x20) sb.Append(' ');
                else if (code > 0x7E) sb.Append('\\').Append(System.Convert.ToString(code, 8).PadLeft(3, '0'));
                else sb.Append((char)code);
            }
            return sb.ToString();
        }
    }
}
