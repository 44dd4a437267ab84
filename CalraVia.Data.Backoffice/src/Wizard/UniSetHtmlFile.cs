/*
 * Writes an HTML page showing one unicode set. The set row supplies the title. Each range's hex
 * bounds are parsed and turned into a table whose rows start at multiples of sixteen code points.
 * Each cell inside the range is a numeric character reference. The page is built in memory and
 * written as UTF-8 in one call. A missing set, an unparseable bound or a write error is logged and
 * gives false.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;
using CalraVia.Data.Backoffice.Database;
using CalraVia.Data.Backoffice.DBManager_WPF;

namespace CalraVia.Data.Backoffice.Wizard
{
    /// <summary>
    /// An HTML page that shows a unicode set: for each of its ranges a table of its characters,
    /// sixteen columns a row, each row headed by the code point of its first column.
    /// </summary>
    public class UniSetHtmlFile
    {
        private const int Columns = 16;

        private readonly MagratheaDBDataSet_noRel _db;
        private readonly int _unicodeSetId;
        private readonly string _fileName;

        public UniSetHtmlFile(MagratheaDBDataSet_noRel db, int unicodeSetId, string fileName)
        {
            _db = db;
            _unicodeSetId = unicodeSetId;
            _fileName = fileName;
        }

        public bool CreateHtmlFile()
        {
            try
            {
                // First throws when no current row has the id, and the catch below turns that into
                // false.
                MagratheaDBDataSet_noRel.UnicodeSetRow set = _db.UnicodeSet.Current.First(s => s.Id == _unicodeSetId);
                // Notes is free text placed in both the title and the h1, so it is encoded once
                // here.
                string title = WebUtility.HtmlEncode("Unicode set " + set.Id + " " + set.Notes);
                StringBuilder html = new StringBuilder();
                html.Append("<!DOCTYPE html>\n<html>\n<head><meta charset=\"utf-8\"><title>").Append(title).Append("</title></head>\n<body>\n<h1>").Append(title).Append("</h1>\n");
                foreach (MagratheaDBDataSet_noRel.UnicodeRangeRow range in _db.GetUnicodeRangesTiedToUnicodeSet(_unicodeSetId))
                {
                    // The bounds are hex strings. HexNumber accepts digits only, so a "0x" prefix
                    // or a blank value throws.
                    int min = int.Parse(range.Min, NumberStyles.HexNumber, CultureInfo.InvariantCulture);
                    int max = int.Parse(range.Max, NumberStyles.HexNumber, CultureInfo.InvariantCulture);
                    html.AppendFormat("<h2>{0:X4} - {1:X4}</h2>\n<table border=\"1\">\n", min, max);
                    // Rows begin at the multiple of 16 at or below min. For min 0x41 and max 0x5A,
                    // the rows start at 0x40 and 0x50, and the loop stops at 0x60. The cell for
                    // 0x40 and the cells for 0x5B to 0x5F stay empty.
                    for (int rowStart = min - min % Columns; rowStart <= max; rowStart += Columns)
                    {
                        html.AppendFormat("<tr><th>{0:X4}</th>", rowStart);
                        for (int code = rowStart; code < rowStart + Columns; code++)
                            html.Append(code < min || code > max ? "<td></td>" : string.Format("<td>&#x{0:X};</td>", code));
                        html.Append("</tr>\n");
                    }
                    html.Append("</table>\n");
                }
                html.Append("</body>\n</html>\n");
                System.IO.File.WriteAllText(_fileName, html.ToString(), Encoding.UTF8);
                return true;
            }
            catch (Exception ex)
            {
                Log.log.LogException("[UniSetHtmlFile][CreateHtmlFile]", ex);
                return false;
            }
        }
    }
}
