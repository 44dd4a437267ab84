/*
 * Keeps the current project validity group and the filter state: the severity view mode, owner
 * ids, guid and the names of projects with errors. It turns them into the grid messages shown by
 * the BTValidity control. Every state change ends in UpdateGraphic, which takes a lock, rebuilds
 * the message list from the filtered items and hands it to the control with the owner ids. Changes
 * come from a new group, a checkbox toggle, a new active configuration or a new list of project
 * names. The optional validityItemStepEnabled handler decides, item by item, whether a message's
 * step is enabled.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.BTValidityManagerWpf
{
    public class PrjValidityManager
    {
        #region properties

        /// <summary>
        /// Receives the owner ids and the rebuilt message list on each redraw.
        /// </summary>
        private BTValidity _BTValidityGUI { get; set; }

        /// <summary>
        /// Static, so one lock is shared by all instances; it keeps the clearing, refilling and
        /// handing over of _msgList in one block.
        /// </summary>
        private static readonly object _lockObj = new object();
        private ProjectValidityGroup _prjValidityGroup = new ProjectValidityGroup();

        /// <summary>
        /// The same list instance is cleared and refilled on each redraw and then passed to
        /// SafeSetItemSource.
        /// </summary>
        private readonly List<GridMessage> _msgList = new List<GridMessage>();
        /// <summary>
        /// Bit flags; at start both errors and warnings are shown (0x1 | 0x2 = 0x3).
        /// </summary>
        private ViewMode _viewMode = ViewMode.Errors | ViewMode.Warnings;
        private List<int> _ownerIds = new List<int>();
        private Guid _guid = Guid.Empty;
        private List<string> _projectNameWithErrors = new List<string>();

        #endregion

        public PrjValidityManager(BTValidity BTValidityGUI)
        {
            _BTValidityGUI = BTValidityGUI;
        }

        public enum ViewMode
        {
            None = 0x0,
            Errors = 0x1,
            Warnings = 0x2,
            Blocking = 0x4
        }

        /// <summary>
        /// Per-item callback; when nobody subscribes, every message is marked step-enabled.
        /// </summary>
        internal event ValidityItemStepEnabledHandler validityItemStepEnabled;

        /// <summary>
        /// Redraws with the stored group and is used after a filter change.
        /// </summary>
        private void Update()
        {
            Update(_prjValidityGroup);
        }

        public void Update(ProjectValidityGroup prjValidityGroup)
        {
            _prjValidityGroup = prjValidityGroup;
            UpdateGraphic();
        }

        private void UpdateGraphic()
        {
            lock (_lockObj)
            {
              _msgList.Clear();
                
              foreach (ValidityItem item in GetValidityItemListToDisplay())
                {
                    if (HasValidityItemSeverityToBeShown(item.Severity))
                    {
                        // The last argument is true when no handler is attached; otherwise it is
                        // the handler's answer for this item.
                        _msgList.Add(new GridMessage(item.Severity, item.ItemValidityDescription, item, null,
                                   validityItemStepEnabled == null || validityItemStepEnabled(item)));

                    }
                }
               
                DrawGrid();
            }
        }


        private void DrawGrid()
        {
          
                try
                {
                    _BTValidityGUI.SetActiveConfiguration(_ownerIds);
                    _BTValidityGUI.SafeSetItemSource(_msgList);
                }
                catch (Exception ex)
                {
                     string msg = ex.Message;
                }
        }

        internal void uiCheckBoxErrors_CheckedChanged(object sender, EventArgs e)
        {
            if ((sender as CheckBox).IsChecked == true)
            {
                _viewMode |= ViewMode.Errors;
            }
            else
            {
                // Clears only the Errors bit. From 0x3, the expression 0x3 & ~0x1 leaves 0x2, so
                // only warnings stay visible.
                _viewMode &= ~ViewMode.Errors;
            }
            Update();
        }

        internal void uiCheckBoxWarnings_CheckedChanged(object sender, EventArgs e)
        {
            if ((sender as CheckBox).IsChecked == true)
            {
                _viewMode |= ViewMode.Warnings;
            }
            else
            {
                _viewMode &= ~ViewMode.Warnings;
            }
            Update();
        }


        /// <summary>
        /// Hands the validity to the stored group without redrawing, so the grid shows it only on
        /// the next update.
        /// </summary>
        public void SetProjectValidity(ProjectValidity prjVal)
        {
            _prjValidityGroup.SetProjectValidity(prjVal);
        }

        public void ResetProjectValidity()
        {
            // With a fresh empty group, only project-not-valid messages can remain after the
            // redraw.
            _prjValidityGroup = new ProjectValidityGroup();
            Update();
        }

        /// <summary>
        /// Replaces all three filter values together, then redraws once.
        /// </summary>
        internal void SetActiveConfiguration(List<int> ownerIds, Guid guid, List<string> projectNameWithErrors)
        {
            _ownerIds = ownerIds;
            _guid = guid;
            _projectNameWithErrors = projectNameWithErrors;
            UpdateGraphic();
        }

        internal void SetProjectNameWithErrors(List<string> projectNameWithErrors)
        {
            _projectNameWithErrors = projectNameWithErrors;
            UpdateGraphic();
        }
        
        #region private methods

        /// <summary>
        /// Returns the group's items for the current owner ids and guid, followed by one error item
        /// per project name. Those extra items are built only when the name list is non-empty and
        /// the owner ids include ProjectValidityGroup.PlantOwnerId.
        /// </summary>
        internal List<ValidityItem> GetValidityItemListToDisplay()
        {
            List<ValidityItem> prjNotValidMessages = new List<ValidityItem>();

            if (_projectNameWithErrors != null && _projectNameWithErrors.Count > 0 && _ownerIds.Contains(ProjectValidityGroup.PlantOwnerId))
                _projectNameWithErrors.ForEach(prjName => prjNotValidMessages.Add(Utility.BTValidatorUtility.GetValidityItemForProjectNotValid(prjName)));


            List<ValidityItem> valItemList = _prjValidityGroup.GetValidityItemsByOwnerIdsAndGuid(_ownerIds, _guid);

            valItemList.AddRange(prjNotValidMessages);
            
            return valItemList; 
        }

        /// <summary>
        /// Only two severities can pass: an Error is shown when the Errors bit is set, and a
        /// Warning when the Warnings bit is set. Any other severity is hidden.
        /// </summary>
        private bool HasValidityItemSeverityToBeShown(Severity severity)
        {
            if ((((_viewMode & ViewMode.Errors) == ViewMode.Errors) && severity == Severity.Error))
            {
                return true;
            }

            if ((((_viewMode & ViewMode.Warnings) == ViewMode.Warnings) && severity == Severity.Warning))
            {
                return true; 
            }
            
            return false; 
        }
        #endregion

    } 
}
