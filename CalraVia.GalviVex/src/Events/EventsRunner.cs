/*
 * Runs a configured Event against the project model, choosing a handler by the event's type. Some
 * handlers only flip an entity's Enabled or Visible flag, or a dynamic node's Enabled flag. Others
 * change an entity's value, validation regexp, numeric range or content, and write the result into
 * the project XmlDocument through XMLConfParser. After a value write, the parameter and reset
 * handlers raise ParameterModifiedByEvent or GridCellEntityModifiedByEvent so that follow-up
 * events on the owning node can run. Every flag returned by an XML write or by a handler is ORed
 * into thereAreModifications, which tells the caller that a save may be needed.
 */
namespace CalraVia.GalviVex.Events
{
    using System;
    using System.Xml;
    using CalraVia.GalviVex.Localization;
    using CalraVia.GalviVex.Managers;
    using CalraVia.GalviVex.Model;
    using CalraVia.GalviVex.Parser;
    using CalraVia.Core.Exceptions;
    using CalraVia.Core.Validation;

    /// <summary>
    /// This class is used to handle the events that occured in the project
    /// </summary>
    internal class EventsRunner
    {
        /// <summary>
        /// Occurs when a parameter modification run is needed.
        /// </summary>
        internal static event ParameterModEvStaticHandler ParameterModifiedByEvent;

        /// <summary>
        /// Occurs when a GridCellEntity modification run is needed.
        /// </summary>
        internal static event GridCellEntityModEvStaticHandler GridCellEntityModifiedByEvent;

        /// <summary>
        /// Runs an event on a Model and modifies it accordingly.
        /// </summary>
        /// <remarks>
        /// The typeof the event run is determined by the Event param
        /// </remarks>
        /// <param name="model">Model object containing the detailed structure of the sections and nodes and parameters of the project could be any entities of the Model</param>
        /// <param name="e">Event to be run</param>
        /// <param name="projectXml">The XmlDocument containing the structure of the project.</param>
        /// <param name="affectedEntity">The ModelEntity affected by the event.</param>
        /// <param name="init">If true tells the method the function is run during init.</param>
        /// <param name="manager">The GalviVex currently executing this code.</param>
        /// <param name="thereAreModifications">Tells the called if there are any modification that might imply an xml file write (save) action</param>
        /// <returns>Returns true if the event was run successfully</returns>
        internal static bool Run(Entities model, Event e, XmlDocument projectXml, ModelEntity affectedEntity, bool init, GalviVexManager manager, out bool thereAreModifications)
        {
            // Starts false so that the branches that never touch the XML (enable, visibility,
            // regexp, dynamic node) report no modifications to the caller.
            thereAreModifications = false;
            // Stays false for any event type not handled by the switch, so unknown types report
            // failure rather than throwing.
            bool ret = false;

            // Every type except the two dynamic-node events and changeContent needs a target
            // entity, and throws a localized BTException carrying the event id when it is null.
            switch (e.Type)
            {
                case EventTypes.disable_property:
                    if (affectedEntity == null) throw new BTException(Localize.GetString("err.Events.TargetValueNotFound", e.Id));

                    ret = RunSetPropertyEnabled(model, e, false, affectedEntity);
                    break;

                case EventTypes.enable_property:
                    if (affectedEntity == null) throw new BTException(Localize.GetString("err.Events.TargetValueNotFound", e.Id));

                    ret = RunSetPropertyEnabled(model, e, true, affectedEntity);
                    break;

                case EventTypes.hide_property:
                    if (affectedEntity == null) throw new BTException(Localize.GetString("err.Events.TargetValueNotFound", e.Id));

                    ret = RunSetPropertyVisibility(model, e, false, affectedEntity);
                    break;

                case EventTypes.show_property:
                    if (affectedEntity == null) throw new BTException(Localize.GetString("err.Events.TargetValueNotFound", e.Id));

                    ret = RunSetPropertyVisibility(model, e, true, affectedEntity);
                    break;

                case EventTypes.reset_to_default:
                    if (affectedEntity == null) throw new BTException(Localize.GetString("err.Events.TargetValueNotFound", e.Id));

                    ret = RunResetToDefault(manager, model, e, projectXml, affectedEntity, out thereAreModifications);
                    break;

                case EventTypes.set_property_value:
                    if (affectedEntity == null) throw new BTException(Localize.GetString("err.Events.TargetValueNotFound", e.Id));

                    ret = RunSetPropertyValue(manager, model, e, projectXml, affectedEntity, out thereAreModifications);
                    break;

                // Dynamic-node events find their node through e.Target, not through
                // affectedEntity, so they skip the null check.
                case EventTypes.run_disable_dynamic_node:
                    ret = RunSetEnabledDynamicNode(model, e, false);
                    break;

                case EventTypes.run_enable_dynamic_node:
                    ret = RunSetEnabledDynamicNode(model, e, true);
                    break;

                case EventTypes.change_regexp:
                    if (affectedEntity == null) throw new BTException(Localize.GetString("err.Events.TargetValueNotFound", e.Id));

                    ret = RunChangeRegExp(model, e, projectXml, affectedEntity);
                    break;

                // There is no null check here, because RunChangeContent itself returns false for a
                // null target or for any entity that is not a GridCellEntity.
                case EventTypes.changeContent:
                    ret = RunChangeContent(model, e, projectXml, affectedEntity, init, manager, out thereAreModifications);
                    break;
                case EventTypes.change_range:
                    if (affectedEntity == null) throw new BTException(Localize.GetString("err.Events.TargetValueNotFound", e.Id));

                    ret = RunChangeRange(model, e, projectXml, affectedEntity, out thereAreModifications);
                    break;

                default:
                    break;
            }

            return ret;
        }

        /// <summary>
        /// Applies a new "min|max" range taken from e.TargetValue and then clamps the current value
        /// back to min when it falls outside. The result is always true, including when the content
        /// is not a range and nothing is changed.
        /// </summary>
        private static bool RunChangeRange(Entities model, Event e, XmlDocument projectXml, ModelEntity affectedEntity, out bool thereAreModifications)
        {
            thereAreModifications = false;
            // Only NumericRange and List entities whose Content really is a RangeContent are
            // changed; any other entity is left untouched.
            if (affectedEntity.Content.Type != ModelEntityType.NumericRange && affectedEntity.Content.Type != ModelEntityType.List)
                return true;

            RangeContent range = null;
            if (affectedEntity.Content is RangeContent)
            {
                range = affectedEntity.Content as RangeContent;
            }
            else
            {
                return true;
            }

            // Both branches parse the bounds in the same way, with AllowFloat choosing between
            // float and int parsing. The parsed values reach SetRange as a boxed float or a boxed
            // int.
            if (affectedEntity is Parameter)
            {
                object min;
                if (range.AllowFloat)
                    min = float.Parse(e.TargetValue.Split('|')[0]);
                else
                    min = int.Parse(e.TargetValue.Split('|')[0]);

                object max;
                if (range.AllowFloat)
                    max = float.Parse(e.TargetValue.Split('|')[1]);
                else
                    max = int.Parse(e.TargetValue.Split('|')[1]);

                range.SetRange(min, max);
            }
            else if (affectedEntity is GridCellEntity)
            {
                object min;
                if (range.AllowFloat)
                    min = float.Parse(e.TargetValue.Split('|')[0]);
                else
                    min = int.Parse(e.TargetValue.Split('|')[0]);

                object max;
                if (range.AllowFloat)
                    max = float.Parse(e.TargetValue.Split('|')[1]);
                else
                    max = int.Parse(e.TargetValue.Split('|')[1]);

                range.SetRange(min, max);
            }


            // The value and the bounds are compared as floats, and int results are widened. For
            // example, with TargetValue "10|20" and Value "25" the test at 184 is true, while
            // Value "15" is left as it is.
            float value;
            if (range.AllowFloat)
                value = float.Parse(affectedEntity.Value);
            else
                value = int.Parse(affectedEntity.Value);

            float targetMin;
            if (range.AllowFloat)
                targetMin = float.Parse(e.TargetValue.Split('|')[0]);
            else
                targetMin = int.Parse(e.TargetValue.Split('|')[0]);

            float targetMax;
            if (range.AllowFloat)
                targetMax = float.Parse(e.TargetValue.Split('|')[1]);
            else
                targetMax = int.Parse(e.TargetValue.Split('|')[1]);


            if (value < targetMin || value > targetMax)
            {
                // The min text is copied straight from TargetValue rather than from the parsed
                // number, so the stored value keeps the event's own formatting. In the example
                // above, "25" becomes "10".
                affectedEntity.Value = e.TargetValue.Split('|')[0];
                affectedEntity.Modified = true;

                if (affectedEntity is Parameter)
                {
                    Parameter param = affectedEntity as Parameter;
                    // SetLeaf writes the value at the parameter's absolute XML path and reports
                    // through thereAreModifications whether the document changed.
                    XMLConfParser.SetLeaf(projectXml, param.GetAbsolutePath(), param.Value, out thereAreModifications);
                }
                else if (affectedEntity is GridCellEntity)
                {
                    GridCellEntity gridcell = affectedEntity as GridCellEntity;
                    DynamicNode dynamicNode = model.GetDynamicNode(gridcell.NodeId);
                    XMLConfParser.SetLeaf(projectXml, gridcell.GetAbsolutePath(), gridcell.Value, out thereAreModifications);
                }
            }


            return true;
        }

        /// <summary>
        /// Looks up the dynamic node by e.Target and only sets its Enabled flag; nothing is written
        /// to the XML.
        /// </summary>
        private static bool RunSetEnabledDynamicNode(Entities model, Event e, bool enabled)
        {
            DynamicNode node = model.GetDynamicNode(e.Target);

            node.Enabled = enabled;
            return true;
        }

        /// <summary>
        /// Only the Visible flag changes; the model and e are not read.
        /// </summary>
        private static bool RunSetPropertyVisibility(Entities model, Event e, bool visible, ModelEntity affectedEntity)
        {
            affectedEntity.Visible = visible;

            return true;
        }

        /// <summary>
        /// Only the Enabled flag changes; no value or XML is touched.
        /// </summary>
        private static bool RunSetPropertyEnabled(Entities model, Event e, bool enable, ModelEntity affectedEntity)
        {
            affectedEntity.Enabled = enable;

            return true;
        }

        /// <summary>
        /// Restores the target's default value, persists it, and then raises the change events. The
        /// reset must come before the write so that the XML receives the default value.
        /// </summary>
        private static bool RunResetToDefault(GalviVexManager manager, Entities model, Event e, XmlDocument projectXml, ModelEntity affectedEntity, out bool thereAreModifications)
        {
            thereAreModifications = false;
            if (affectedEntity is Parameter)
            {
                Parameter p = affectedEntity as Parameter;

                p.ResetToDefaultParameter();
                XMLConfParser.WriteParameterValueToXml(projectXml, p, manager, out thereAreModifications);
                // Finds the node that owns the parameter so its configured events can be passed to
                // the handler.
                Node affectedNode = model.GetNode(model.GetNodeIdByParameterId(p.Pid));

                // OnStringValueModified is raised first and OnSetParamValue second, each with the
                // parameter's displayed text. With |=, the flag is true if the XML write or either
                // handler reports a change.
                thereAreModifications |= ParameterModifiedByEvent(manager.Id, affectedNode, affectedNode.GetEventByType(EventType.OnStringValueModified), p, p.GetContentDisplayedText());
                thereAreModifications |= ParameterModifiedByEvent(manager.Id, affectedNode, affectedNode.GetEventByType(EventType.OnSetParamValue), p, p.GetContentDisplayedText());
            }
            else if (affectedEntity is GridCellEntity)
            {
                GridCellEntity gridCell = affectedEntity as GridCellEntity;
                DynamicNode dynamicNode = model.GetDynamicNode(gridCell.NodeId);

                // The reset is given the project XML and every grid entity of the node.
                gridCell.ResetToDefaultGridCell(projectXml, dynamicNode.GetGridEntities(true));
                // Rewrites the node's XML with ModifyXml for the single grid entity that holds
                // this cell, found by EntityTypeId and EntityId.
                XMLConfParser.WriteDynamicNodeToXml(projectXml, dynamicNode, model, WriteDynAction.ModifyXml, model.GetGridEntity(gridCell.EntityTypeId, gridCell.EntityId), manager, out thereAreModifications);
                thereAreModifications |= GridCellEntityModifiedByEvent(manager.Id, dynamicNode, dynamicNode.GetEventByType(EventType.OnCellValueModified), gridCell, null);
            }

            return true;
        }

        /// <summary>
        /// Replaces the content's validation regexp and re-checks only the current value against
        /// it, storing the result in FormalValidity. The value itself and the XML are not changed.
        /// </summary>
        private static bool RunChangeRegExp(Entities model, Event e, XmlDocument projectXml, ModelEntity affectedEntity)
        {
            affectedEntity.Content.RegExp = e.TargetValue;
            CalraVia.Core.Validation.ProjectsValidity.ValidityItem validity = null;
            if (!ValidatorManager.DoRegExpCheckOnly(affectedEntity, affectedEntity.Value, out validity, true))
                affectedEntity.FormalValidity = validity;

            affectedEntity.FormalValidity = validity;

            return true;
        }

        /// <summary>
        /// Sets the target's value from e.TargetValue and then follows the same write-and-notify
        /// sequence as RunResetToDefault. TargetValue may be a literal, a bracketed "[id]"
        /// reference, or text holding a "{...}" arithmetic expression.
        /// </summary>
        private static bool RunSetPropertyValue(GalviVexManager manager, Entities model, Event e, XmlDocument projectXml, ModelEntity affectedEntity, out bool thereAreModifications)
        {
            thereAreModifications = false;
            // gridEntityId is non-null only for grid cells. ExpressionParser then resolves "[key]"
            // references against cells of the same grid entity, found by e.EntityID and this id,
            // instead of against parameters.
            string gridEntityId = null;
            if (affectedEntity is GridCellEntity)
            {
                var cell = affectedEntity as GridCellEntity;
                gridEntityId = cell.EntityId.ToString();
            }
            string valToEvalOrSet = ExpressionParser.EvaluateExpression(model, e.TargetValue, gridEntityId, e.EntityID);
            // When TargetLocalize is set, the evaluated text is used as a localization key rather
            // than as the value itself.
            affectedEntity.Value = e.TargetLocalize ? Localize.GetString(valToEvalOrSet) : valToEvalOrSet;

            // Plugin-backed entities pass their new value to PluginManager before the XML write.
            if (affectedEntity.IsPlugin())
                PluginManager.SetPluginValue(affectedEntity);

            if (affectedEntity is Parameter)
            {
                Parameter p = affectedEntity as Parameter;
                XMLConfParser.WriteParameterValueToXml(projectXml, p, manager, out thereAreModifications);
                Node affectedNode = model.GetNode(model.GetNodeIdByParameterId(p.Pid));
                thereAreModifications |= ParameterModifiedByEvent(manager.Id, affectedNode, affectedNode.GetEventByType(EventType.OnStringValueModified), p, p.GetContentDisplayedText());
                thereAreModifications |= ParameterModifiedByEvent(manager.Id, affectedNode, affectedNode.GetEventByType(EventType.OnSetParamValue), p, p.GetContentDisplayedText());
            }
            else if (affectedEntity is GridCellEntity)
            {
                GridCellEntity cell = affectedEntity as GridCellEntity;
                DynamicNode node = model.GetDynamicNode(cell.NodeId);
                XMLConfParser.WriteDynamicNodeToXml(projectXml, node, model, WriteDynAction.ModifyXml, model.GetGridEntity(cell.EntityTypeId, cell.EntityId), manager, out thereAreModifications);
                thereAreModifications |= GridCellEntityModifiedByEvent(manager.Id, node, node.GetEventByType(EventType.OnCellValueModified), cell, null);
            }

            return true;
        }

        /// <summary>
        /// Swaps a grid cell's content model for one parsed from e.ChangeContentNode, sets the
        /// cell's value, creates a new plugin instance, and rewrites the node's XML.
        /// </summary>
        private static bool RunChangeContent(Entities model, Event e, XmlDocument projectXml, ModelEntity affectedEntity, bool init, GalviVexManager manager, out bool thereAreModifications)
        {
            thereAreModifications = false;

            GridCellEntity cell = affectedEntity as GridCellEntity;
            if (cell == null)
                return false;

            DynamicNode node = model.GetDynamicNode(cell.NodeId);

            // Every grid entity of the same type gets the cell's RelativeLeaf marked as
            // non-mergeable, not only the entity that owns this cell.
            var entities = model.GetGridEntitiesByEntityTypeId(cell.EntityTypeId);
            foreach (var entity in entities)
                entity.AddNonMergeableNode(cell.Content.RelativeLeaf);

            {
                // The new column model is parsed with the cell's current model as input.
                GridCellEntityModel gc = XMLParametersParser.ParseEntityColumnModel(e.ChangeContentNode, cell.GetModel(), manager);
                cell.SetContent(gc.Content);
                // During init the saved value is read back from the XML so that loading keeps it.
                // At any other time the cell is reset to the default of its new content.
                if (init)
                    cell.Value = XMLConfParser.ReadLeaf(projectXml, cell.GetAbsolutePath());
                else
                    cell.ResetToDefaultGridCell(projectXml, node.GetGridEntities(true));
                // The plugin instance is created after the new content and value are in place.
                cell.CreatePluginInstance();

                XMLConfParser.WriteDynamicNodeToXml(projectXml, node, model, WriteDynAction.ModifyXml, model.GetGridEntity(cell.EntityTypeId, cell.EntityId), manager, out thereAreModifications);


                return true;
            }
        }
    }
}
