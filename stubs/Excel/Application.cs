// Stands in for Microsoft Excel, which the tasks start with CreateObject("Excel.Application") to
// regenerate a workbook: Workbooks.Open reads the file (a missing file fails as in Excel),
// RefreshAll has no data connections to refresh here, and Save writes the workbook back, so its
// date shows the regeneration.
using System.IO;
using System.Runtime.InteropServices;

namespace ExcelStandIn
{
    [ProgId("Excel.Application")]
    public class Application
    {
        public bool DisplayAlerts { get; set; }
        public Workbooks Workbooks { get; } = new Workbooks();
        public void Quit() { }
    }

    public class Workbooks
    {
        public Workbook Open(string fileName) { return new Workbook(fileName); }
    }

    public class Workbook
    {
        private readonly string _fileName;
        private readonly byte[] _content;

        internal Workbook(string fileName)
        {
            _content = File.ReadAllBytes(fileName);
            _fileName = fileName;
        }

        public void RefreshAll() { }
        public void Save() { File.WriteAllBytes(_fileName, _content); }
        public void Close(bool saveChanges) { if (saveChanges) Save(); }
    }
}
