/*
 * Fills a SmartPropertyGrid-based parameters manager from the Entities model. Build registers
 * every category and parameter id with the grid. DrawGridBasedOnSelectedNodeId then clears the
 * grid and walks the node's root categories, their child categories and their parameters,
 * appending a property for each visible parameter with its validator, status tag, feel and look.
 * The property id of each appended parameter goes into pg.IdList, which PopulateValue later checks
 * before it supplies drop-down entries for a property. Grid property ids are looked up from the
 * same Cid and Pid values that Build registered.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.StaticGrid.Validator;
using CalraVia.GalviVex.StaticGrid.Converter;
using VisualHint.SmartPropertyGrid;

namespace CalraVia.GalviVex.StaticGrid.Builder
{
    internal class PGParamsMgrBuilder
    {
        /// <summary>
        /// Does nothing when either argument is null. Each Category Cid and each Parameter Pid is
        /// passed to pg's mapping methods, and the Append methods below ask pg for property ids by
        /// these same ids.
        /// </summary>
        internal static void Build (PGParametersManager pg, Entities model)
        {
            if(null == pg || null == model)
                return;

            model.GetAllCategories ().ForEach (delegate (Category c) { pg.AddPropertyCategoryMapping (c.Cid); });
            model.GetAllParameters ().ForEach (delegate (Parameter p) { pg.AddPropertyParameterMapping (p.Pid); });
        }

        /// <summary>
        /// Answers the grid's request for drop-down text. The result stays an empty array unless
        /// the property id is in pg.IdList and the parameter's content is a ListContent. Otherwise
        /// it is the Text of each list item, in list order, after the optional range filter.
        /// </summary>
        internal static void PopulateValue (PGParametersManager pg, DisplayedValuesNeededEventArgs e, Entities model)
        {
            string[] stringVect = new string[] { };

            if (pg.IdList.Contains (e.PropertyEnum.Property.Id))
            {
                int pgIdSelected = e.PropertyEnum.Property.Id;
                string paramId = pg.GetIdParameter(pgIdSelected) ;
                Parameter par = model.GetParameter(paramId);
                ListContent lc = par.Content as ListContent;
                if (null != lc)
                {
                    List<ListItem> list = lc.List;
                    Range range = lc.Range;
                    // With a range, items whose Value parses outside [Min, Max] inclusive are
                    // dropped. For example, Min 2, Max 5 and item values "1", "3", "7" leave only
                    // the "3" item. Values are parsed as float when Min is a float, and as int
                    // otherwise.
                    if(range != null)
                    {
                        if (range.Min is float)
                            list = list.FindAll(delegate(ListItem i) { return float.Parse(i.Value) >= (float)range.Min && float.Parse(i.Value) <= (float)range.Max; });
                        else
                            list = list.FindAll(delegate(ListItem i) { return int.Parse(i.Value) >= (int)range.Min && int.Parse(i.Value) <= (int)range.Max; });
                    }
                    stringVect = new string[list.Count];
                    for (int i = 0; i < list.Count; i++)
                        stringVect[i] = list[i].Text;
                }
            }
            e.DisplayedValues = stringVect;
        }

        /// <summary>
        /// Rebuilds the grid for one node. Nothing happens if pg or model is null, but prpNode is
        /// not checked.
        /// </summary>
        internal static void DrawGridBasedOnSelectedNodeId (GalviVexManager manager, PGParametersManager pg, Entities model, Node prpNode)
        {
            if(null == pg || null == model)
                return;

            // Clearing the grid and resetting IdList first keeps the ids of a previously shown
            // node out of the PopulateValue check.
            pg.Clear ();
            pg.CommentsForeColor = Color.Black;
            pg.IdList = new List<int> ();

            List<Category> rootCategories = model.GetRootCategoriesByNodeId(prpNode.Nid);
            AppendRootCategories (manager, model, pg, rootCategories, prpNode);
            // Scrolls to the property recorded in the node's status, which this cast expects to be
            // a PgStatusInformation.
            pg.EnsurePropertyVisible ((prpNode.Status as PgStatusInformation).FirstVisiblePropertyId);
        }

        static void AppendRootCategories (GalviVexManager manager, Entities model, PGParametersManager pgItem, List<Category> rootCategories, Node prpNode)
        {
            // An invisible root category is skipped together with all its parameters and child
            // categories.
            foreach (Category rootCategory in rootCategories)
            {
                int rootCategoryPgId = pgItem.GetIdPropertyFromCategory (rootCategory.Cid);
                if (rootCategory.Visible)
                {
                    PropertyEnumerator rootEnum = pgItem.AppendRootCategory (rootCategoryPgId, rootCategory.GetDescription());
                    rootEnum.Property.Comment = rootCategory.GetComment();
                    pgItem.PropList.Add (rootEnum);

                    // Parameters directly under the root are appended before its child categories,
                    // so they come first under the root entry.
                    AppendParameters (manager, pgItem, model.GetSortedChildParameters (rootCategory.Cid), rootEnum, prpNode);

                    AppendChildCategories (manager, model, pgItem, model.GetSortedChildCategories (rootCategory.Cid), rootEnum, prpNode);
                }
            }
        }

        /// <summary>
        /// Adds one level of sub-categories under rootEnum, each with its parameters. It does not
        /// recurse, so categories below this level are not appended here.
        /// </summary>
        static void AppendChildCategories (GalviVexManager manager, Entities model, PGParametersManager pg, List<Category> childCategories, PropertyEnumerator rootEnum, Node prpNode)
        {
            foreach (Category childCategory in childCategories)
            {
                if (childCategory.Visible)
                {
                    int childCategoryPgId = pg.GetIdPropertyFromCategory (childCategory.Cid);
                    PropertyEnumerator catEnum = pg.AppendSubCategory (rootEnum, childCategoryPgId, childCategory.GetDescription());
                    catEnum.Property.Comment = childCategory.GetComment();
                    pg.PropList.Add (catEnum);

                    AppendParameters (manager, pg, model.GetSortedChildParameters (childCategory.Cid), catEnum, prpNode);
                }
            }
        }

        /// <summary>
        /// Appends each visible parameter under catEnum and configures it. The found flag lasts for
        /// one call only: once a LangLocalizerPar parameter gets a true answer from
        /// RaiseAskIsLocalizerMonoLang, every later PackLocalizerPar parameter in the same list is
        /// skipped. Its Enabled flag is still updated before the skip.
        /// </summary>
        static void AppendParameters (GalviVexManager manager, PGParametersManager pg,
                                      List<Parameter> pars, PropertyEnumerator catEnum, Node prpNode)
        {
            bool found = false;
            foreach (Parameter par in pars)
            {
                if (par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.LangLocalizerPar)
                {
                    bool askRes = manager.RaiseAskIsLocalizerMonoLang();
                    if (askRes) found = true;
                }

                else if (par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.PackLocalizerPar)
                {
                    // A pack localizer parameter is disabled when its list holds exactly one item
                    // and enabled otherwise. This cast expects ListContent.
                    List<ListItem> lst = (par.Content as ListContent).List;

                    if (lst.Count == 1)
                        par.Enabled = false;
                    else par.Enabled = true;

                    if (found)
                        continue;
                }

                if (par.Visible)
                {
                    int parPgId = pg.GetIdPropertyFromParameter(par.Pid);
                    // Recording the id here is what lets PopulateValue supply list entries for
                    // this property.
                    pg.IdList.Add(parPgId);
                    PropertyEnumerator parEnum = pg.AppendProperty(catEnum, parPgId, par.GetDescription(), par, "Value", par.GetComment());
                    pg.PropList.Add(parEnum);

                    // Default validator for every parameter. The TrackBar case below replaces it.
                    parEnum.Property.Value.Validator = new BTParamsMgrValidator(pg, parEnum, par);

                    if (par.ReadOnly) pg.ReadonlyPropertyByParameter(par.Pid, true);
                    if (!par.Enabled) pg.EnablePropertyByParameter(par.Pid, false);

                    // Error and Warning statuses get matching tags, and any other status is tagged
                    // Normal.
                    switch (par.ParameterStatus)
                    {
                        case EntityStatus.Error:
                            parEnum.Property.Tag = new CalraVia.GUI.CommonComponents.Grids.PropertyGrids.BTPropertyTag(CalraVia.GUI.CommonComponents.Grids.PropertyGrids.PropertyStatusTags.Error);
                            break;
                        case EntityStatus.Warning:
                            parEnum.Property.Tag = new CalraVia.GUI.CommonComponents.Grids.PropertyGrids.BTPropertyTag(CalraVia.GUI.CommonComponents.Grids.PropertyGrids.PropertyStatusTags.Warning);
                            break;
                        default:
                            parEnum.Property.Tag = new CalraVia.GUI.CommonComponents.Grids.PropertyGrids.BTPropertyTag(CalraVia.GUI.CommonComponents.Grids.PropertyGrids.PropertyStatusTags.Normal);
                            break;
                    }

                    // Feel and look are chosen by content type. Types without a case keep what
                    // AppendProperty gave them.
                    switch (par.Content.Type)
                    {
                        case ModelEntityType.List:
                        case ModelEntityType.NumericList:
                        case ModelEntityType.TagList:
                            parEnum.Property.Feel = pg.GetRegisteredFeel("list");
                            break;
                        case ModelEntityType.Plugin:
                        case ModelEntityType.Counter:
                            parEnum.Property.Feel = pg.GetRegisteredFeel("button");
                            break;
                        case ModelEntityType.Date:
                            parEnum.Property.Feel = pg.GetRegisteredFeel("datetime");
                            break;
                        case ModelEntityType.String:
                            // Only encrypted GenericContent strings get the password feel and
                            // look. Other strings keep their defaults.
                            if (par.Content is GenericContent && (par.Content as GenericContent).Encrypt)
                            {
                                parEnum.Property.Feel = pg.GetRegisteredFeel("editpwd");
                                parEnum.Property.Look = new PropertyPasswordLook();
                            }
                            break;
                        case ModelEntityType.TrackBar:
                            TrackBarContent tbc = par.Content as TrackBarContent;
                            // The bounds come from the track bar content, and values pass through
                            // ParamsMgrConverter.
                            BTPropertyValidatorMinMax validator = new BTPropertyValidatorMinMax(tbc.TrackBarMin, tbc.TrackBarMax, new ParamsMgrConverter(), par, parEnum.Property);                            
                            parEnum.Property.Value.Validator = validator;
                            parEnum.Property.Feel = pg.GetRegisteredFeel ("trackbar");
                            break;
                        case ModelEntityType.Int:
                            parEnum.Property.Feel = pg.GetRegisteredFeel("maskededit");
                            PropertyMaskedEditLook mel = new PropertyMaskedEditLook("99999999999999999", ' ');
                            parEnum.Property.Look = mel;
                            break;
                        default:
                            break;
                    }
                    // Modified parameters are drawn in bold.
                    if (par.Modified) pg.SetPropertyFontBold(parPgId, true);
                }
            }
        }
    }
}
