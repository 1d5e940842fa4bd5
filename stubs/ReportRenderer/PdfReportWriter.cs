// Stands in for the report engine (.rpt renderer) that Brinofen.Reporting hands a report to: it
// writes a plain PDF (Helvetica text on A4 pages, 50 lines a page) of the report's title, its
// parameters and the rows of its data, one line a row.
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace ReportRenderer
{
    public static class PdfReportWriter
    {
        public static void Write(string path, string title, IEnumerable<KeyValuePair<string, string>> parameters, DataTable rows)
        {
            var lines = new List<string> { title, "" };
            lines.AddRange(parameters.Select(p => p.Key + ": " + p.Value));
            lines.Add("");
            lines.Add(string.Join(" | ", rows.Columns.Cast<DataColumn>().Select(c => c.ColumnName)));
            foreach (DataRow row in rows.Rows)
                lines.Add(string.Join(" | ", row.ItemArray.Select(v => v is System.DateTime d ? d.ToString(d.TimeOfDay.Ticks == 0 ? "yyyy-MM-dd" : "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture)
                    : System.Convert.ToString(v, CultureInfo.InvariantCulture))));
            var pages = Enumerable.Range(0, (lines.Count + 49) / 50).Select(i => lines.Skip(i * 50).Take(50).ToList()).ToList();

            // Objects: 1 catalog, 2 page tree, 3 font, then a page and its content stream for each page.
            var objects = new List<string>
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [" + string.Join(" ", pages.Select((p, i) => (4 + 2 * i) + " 0 R")) + "] /Count " + pages.Count + " >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"
            };
            for (int i = 0; i < pages.Count; i++)
            {
                var text = new StringBuilder("BT /F1 10 Tf 14 TL 50 800 Td\n");
                foreach (var line in pages[i]) text.Append('(').Append(Escape(line)).Append(") Tj T*\n");
                text.Append("ET");
                objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " + (5 + 2 * i) + " 0 R >>");
                objects.Add("<< /Length " + Latin1.GetByteCount(text.ToString()) + " >>\nstream\n" + text + "\nendstream");
            }

            var pdf = new StringBuilder("%PDF-1.4\n");
            var offsets = new List<int>();
            for (int i = 0; i < objects.Count; i++)
            {
                offsets.Add(Latin1.GetByteCount(pdf.ToString()));
                pdf.Append(i + 1).Append(" 0 obj\n").Append(objects[i]).Append("\nendobj\n");
            }
            int xref = Latin1.GetByteCount(pdf.ToString());
            pdf.Append("xref\n0 ").Append(objects.Count + 1).Append("\n0000000000 65535 f \n");
            foreach (var offset in offsets) pdf.Append(offset.ToString("D10")).Append(" 00000 n \n");
            pdf.Append("trailer\n<< /Size ").Append(objects.Count + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
            File.WriteAllBytes(path, Latin1.GetBytes(pdf.ToString()));
        }

        private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        private static string Escape(string text)
        {
            return new string(text.Select(c => c > 255 || char.IsControl(c) ? '?' : c).ToArray()).Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)");
        }
    }
}
