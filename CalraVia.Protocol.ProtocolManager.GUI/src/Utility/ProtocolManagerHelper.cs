using System.IO;
using System.Text;
using CalraVia.GUI.CommonComponents.Grids.PropertyGrids;

namespace CalraVia.Protocol.ProtocolManager.GUI.Utility
{
    public static class ProtocolManagerHelper
    {
        /// <summary>The protocol manager that runs the current operation.</summary>
        public static ProtocolManagerGUI ProtocolManagerInstance { get; set; }

        /// <summary>Writes the header lines, then a line a row of the operations log, to the file.</summary>
        public static void ExportPrpMessages(PrpProtocolOperations grid, string fileName, string[] header)
        {
            StringBuilder sb = new StringBuilder();
            foreach (string line in header ?? new string[0])
                sb.AppendLine(line);
            foreach (PrpProtocolOperations.PrpOperation op in grid.Operations)
                sb.AppendLine(op.Icon == PrpProtocolOperations.PrpIcon.Group
                    ? op.Text
                    : string.Format("{0}{1}\t{2}", op.Group != null ? "\t" : string.Empty, op.Icon, op.Text));
            File.WriteAllText(fileName, sb.ToString(), Encoding.UTF8);
        }
    }
}
