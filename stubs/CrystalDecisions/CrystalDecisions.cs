// Stand-in for Crystal Reports (a renderer, not rebuilt here): the members that EnvioCorreo.vb
// calls. Load fails on a missing file as the real engine does; Export writes the bound DataSet
// as XML to the export file instead of rendering a PDF.
using System.Data;
using System.IO;

namespace CrystalDecisions.Shared
{
    public enum ExportDestinationType { NoDestination, DiskFile }
    public enum ExportFormatType { NoFormat, PortableDocFormat }

    public class DiskFileDestinationOptions
    {
        public string DiskFileName { get; set; }
    }

    public class PdfRtfWordFormatOptions { }

    public class ExportOptions
    {
        public ExportDestinationType ExportDestinationType { get; set; }
        public ExportFormatType ExportFormatType { get; set; }
        public object DestinationOptions { get; set; }
        public object FormatOptions { get; set; }
    }
}

namespace CrystalDecisions.CrystalReports.Engine
{
    using CrystalDecisions.Shared;

    public class ReportDocument
    {
        private DataSet datos;
        public ExportOptions ExportOptions { get; } = new ExportOptions();

        public void Load(string filename)
        {
            if (!File.Exists(filename))
                throw new FileNotFoundException("Load report failed.", filename);
        }

        public void SetDataSource(DataSet dataSet)
        {
            datos = dataSet;
        }

        public void Export()
        {
            var destino = (DiskFileDestinationOptions)ExportOptions.DestinationOptions;
            if (datos == null)
                File.WriteAllText(destino.DiskFileName, "");
            else
                datos.WriteXml(destino.DiskFileName);
        }
    }

    public class ReportClass : ReportDocument { }
}
