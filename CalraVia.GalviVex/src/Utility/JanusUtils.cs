/*
 * Static helpers that bridge Janus GridEX types to Janus UI types and read grid selections. Two
 * switch-based converters map GridEX visual styles and Office 2007 colour schemes to their UI
 * counterparts case by case, and fall back to Default for anything not listed. A selection helper
 * turns a GridEXSelectedItemCollection into a list of record rows. A predicate returns true only
 * for the TimePicker and CustomEdit edit types. The class holds no state, so its methods can be
 * called in any order.
 */
using System.Collections.Generic;
using Janus.Windows.GridEX;
using Janus.Windows.UI.Dock;
 
using Janus.Windows.UI;
 


namespace CalraVia.GalviVex.Utility
{
    /// <summary>
    /// Classe di utility per working con Janus
    /// </summary>
    internal static class JanusUtils
    {
        
#region New_SkinStyle

        /// <summary>
        /// COnverte un oggetto di tipo : Janus.Windows.GridEX.VisualStyle in tipo Janus.Windows.UI.VisualStyle
        /// </summary>
        /// <param name="visualStyle"></param>
        /// <returns></returns>
        internal static Janus.Windows.UI.VisualStyle ConvertVisualStyleForUi(Janus.Windows.GridEX.VisualStyle visualStyle)
        {
            Janus.Windows.UI.VisualStyle vStyle;

            // The GridEX and UI enums are separate types, so each member is matched explicitly;
            // for example, GridEX Office2010 becomes UI Office2010, while any GridEX style without
            // a case yields UI Default.
            switch (visualStyle)
            {
                case Janus.Windows.GridEX.VisualStyle.Office2007:
                    vStyle = Janus.Windows.UI.VisualStyle.Office2007;
                    break;

                case Janus.Windows.GridEX.VisualStyle.Office2010:
                    vStyle = Janus.Windows.UI.VisualStyle.Office2010;
                    break;

                case Janus.Windows.GridEX.VisualStyle.Office2003:
                    vStyle = Janus.Windows.UI.VisualStyle.Office2003;
                    break;

                case Janus.Windows.GridEX.VisualStyle.VS2005:
                    vStyle = Janus.Windows.UI.VisualStyle.VS2005;
                    break;

                default:
                    vStyle = Janus.Windows.UI.VisualStyle.Default;
                    break;
            }

            return vStyle;
        }

        /// <summary>
        /// COnverte un oggetto di tipo : Janus.Windows.GridEX.Office2007ColorScheme in tipo Janus.Windows.UI.Office2007ColorScheme
        /// </summary>
        /// <param name="color"></param>
        /// <returns></returns>
        internal static Janus.Windows.UI.Office2007ColorScheme ConvertColorSchemeForUi(Janus.Windows.GridEX.Office2007ColorScheme color)
        {
            Janus.Windows.UI.Office2007ColorScheme colorScheme;

            // Black, Blue, Silver and Custom map one to one; any other GridEX scheme falls through
            // to UI Default.
            switch (color)
            {
                case Janus.Windows.GridEX.Office2007ColorScheme.Black:
                    colorScheme = Janus.Windows.UI.Office2007ColorScheme.Black;
                    break;

                case Janus.Windows.GridEX.Office2007ColorScheme.Blue:
                    colorScheme = Janus.Windows.UI.Office2007ColorScheme.Blue;
                    break;

                case Janus.Windows.GridEX.Office2007ColorScheme.Silver:
                    colorScheme = Janus.Windows.UI.Office2007ColorScheme.Silver;
                    break;

                case Janus.Windows.GridEX.Office2007ColorScheme.Custom:
                    colorScheme = Janus.Windows.UI.Office2007ColorScheme.Custom;
                    break;

                default:
                    colorScheme = Janus.Windows.UI.Office2007ColorScheme.Default;
                    break;
            }

            return colorScheme;
        }


#endregion


#region GridEx

        /// <summary>
        /// Prende tutte le righe in un GridEXSelectedItemCollection se sono seleziate
        /// </summary>
        /// <param name="itemCollection"></param>
        /// <returns></returns>
        internal static List<GridEXRow> GetGridRowsFromItemCollection(Janus.Windows.GridEX.GridEXSelectedItemCollection itemCollection)
        {
            // Any exception raised while enumerating or reading items is swallowed and an empty
            // list is returned, so callers never receive null but cannot tell a failure from an
            // empty selection.
            try
            {
                List<GridEXRow> rowList = new List<GridEXRow>();
                foreach (Janus.Windows.GridEX.GridEXSelectedItem item in itemCollection)
                {
                    // Only record rows with a non-negative Position are kept, and other row types
                    // are skipped; for example, three selected items where one is not a Record row
                    // yield two rows.
                    if (item.RowType == Janus.Windows.GridEX.RowType.Record && item.Position >= 0)
                    {
                        rowList.Add(item.GetRow());
                    }
                }
                return rowList;
            }
            catch
            {
                return new List<GridEXRow>();
            }
        }

        /// <summary>
        /// Verifica se l'evento di ingresso è manage
        /// </summary>
        /// <param name="editType"></param>
        /// <returns></returns>
        internal static bool EditTypeManageDoubleClick(EditType editType)
        {
            // Returns true only for TimePicker and CustomEdit; every other EditType reaches the
            // default branch and returns false.
            switch (editType)
            {
                case EditType.TimePicker:
                case EditType.CustomEdit:
                    return true;

                default:
                    return false;
            }
        }

#endregion


    }
}
