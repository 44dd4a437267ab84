/*
 * Puts one of two step-navigation controls, a tab strip or a wizard button bar, behind a single
 * set of events and update calls. The public constructor that is called decides which control
 * exists: the step-list constructor builds only the tab manager, and the count-based one builds
 * only the wizard manager. Both first pass through a shared constructor that checks the style and
 * the step count. Tab selection and the wizard's back, home and next buttons first ask
 * PageChanging and are dropped when it returns false, while the inner wizard buttons are forwarded
 * without that check.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using CalraVia.Core;
using CalraVia.Core.Events;
using CalraVia.Core.Exceptions;
using CalraVia.GUI.CommonComponents;
using CalraVia.GUI.CommonComponents.Grids.Misc;
using CalraVia.SDC.Gui.Navigation;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Model;
using CalraVia.SDC.Utility;


namespace CalraVia.SDC.Manager
{
    class NavigationManager
    {
        /// <summary>
        /// Tab mode: _wizard stays null, so every wizard-only method below returns without doing
        /// anything.
        /// </summary>
        internal NavigationManager(SDCStyle style, List<Step> stepList)
            : this(style, stepList.Count)
        {
            _stepList = stepList;

            _tab = new TabManager();
            // Positions are 1-based, so the loop asks for positions 1 through Count rather than
            // reading the list by index.
            for (int i = 0; i < stepList.Count; i++)
            {
                Step step = SDCUtility.GetStepFromPosition(i + 1, stepList);
                // Missing or hidden steps get no page. With steps at positions 1–4 and position 2
                // hidden, three pages are added, for positions 1, 3 and 4, in that order.
                if (step != null && step.Visible)
                {
                    _tab.AddPage(Localize.GetString(step.Name), step.Id);
                }
            }

            // _selectedPageIndex is still 0 here. The handler is attached only on the next line,
            // so this first selection skips the PageChanging check and raises no
            // SelectedIndexChanged.
            _tab.SelectedPageIndex = _selectedPageIndex;

            AssignTabEventHandlers();
        }

        /// <summary>
        /// Wizard mode: _tab and _stepList stay null. Only numberOfValidSteps is range-checked;
        /// numberOfEnabledSteps is the denominator of the step label and can be replaced later
        /// through UpdateNumberOfEnabledSteps.
        /// </summary>
        internal NavigationManager(SDCStyle style, int numberOfValidSteps, int numberOfEnabledSteps)
            : this(style, numberOfValidSteps)
        {
            _wizard = new WizardManager();
            AssignWizardEventHandlers();
            _numberOfEnabledSteps = numberOfEnabledSteps;
        }

        /// <summary>
        /// Runs before either public constructor body. A style other than Wizard or Tab, or fewer
        /// than two steps, throws BTException before any control is built; a one-step list fails
        /// with 1 formatted into the message.
        /// </summary>
        NavigationManager(SDCStyle style, int numberOfValidSteps)
        {
            if (style != SDCStyle.Wizard && style != SDCStyle.Tab)
            {
                throw new BTException(Localize.GetString("err.internalError"));
            }

            if (numberOfValidSteps < 2)
            {
                throw new BTException(string.Format(Localize.GetString("err.NumeberOfStepsNotCorrect"), numberOfValidSteps));
            }

            _style = style;
            _numberOfValidSteps = numberOfValidSteps;
        }

        void AssignWizardEventHandlers()
        {
            if (_wizard != null)
            {
                _wizard.BTNBackClick += _wizard_BTNBackClick;
                _wizard.BTNHomeClick += _wizard_BTNHomeClick;
                _wizard.BTNNextClick += _wizard_BTNNextClick;

                _wizard.BTNInnerBackClick += _wizard_BTNInnerBackClick;
                _wizard.BTNInnerCutClick += _wizard_BTNInnerCutClick;
                _wizard.BTNInnerMoveDownClick += _wizard_BTNInnerMoveDownClick;
                _wizard.BTNInnerMoveUpClick += _wizard_BTNInnerMoveUpClick;
                _wizard.BTNInnerNextClick += _wizard_BTNInnerNextClick;
                _wizard.BTNInnerPasteClick += _wizard_BTNInnerPasteClick;
                _wizard.BTNInnerCopyClick += _wizard_BTNInnerCopyClick;
                _wizard.BTNInnerRearrangeClick += _wizard_BTNInnerReArrangeClick;
                _wizard.BTNInnerChangeSkinClick += _wizard_BTNInnerChangeSkinClick;
            }
        }

        void AssignTabEventHandlers()
        {
            if (_tab != null)
            {
                _tab.SelectedIndexChanged += _tab_SelectedIndexChanged;
            }
        }

        /// <summary>
        /// Tabs have already switched when this fires, so a veto has to move the selection back
        /// instead of cancelling it.
        /// </summary>
        void _tab_SelectedIndexChanged(object sender, PageManagerEventArgs e)
        {
            // Set while the index is being restored below, so the change raised by that restore is
            // ignored.
            if (_silent)
            {
                return;
            }

            if (!StepChanging())
            {
                //restore tab index
                _silent = true;
                _tab.SelectedPageIndex = _selectedPageIndex;
                _silent = false;

                return;
            }
            
            // Stored only after approval, so it always holds the last accepted page and is the
            // value restored on the next veto.
            _selectedPageIndex = _tab.SelectedPageIndex;

            if (SelectedIndexChanged != null)
            {
                SelectedIndexChanged(_selectedPageIndex);
            }
        }

        /// <summary>
        /// Home and back share canMovePrevious. Calling with 3, true, false passes 3 and the stored
        /// enabled-step count to the label, enables home and back, and disables next.
        /// </summary>
        internal void UpdateNavigationButtons(int currentStepPosition, bool canMovePrevious, bool canMoveNext)
        {
            if (_wizard != null)
            {
                _wizard.SetStepLabel(currentStepPosition, _numberOfEnabledSteps);
                _wizard.SetBtnHomeEnabled(canMovePrevious);
                _wizard.SetBtnBackEnabled(canMovePrevious);
                _wizard.SetBtnNextEnabled(canMoveNext);
            }

        }

        /// <summary>
        /// Array slot i sets the visibility of tab i, starting at 0, because validSteps is
        /// post-incremented. The array length is not checked against the number of pages.
        /// </summary>
        internal void UpdateTabVisibility(bool[] visibilities)
        {
            if (_tab != null && visibilities != null)
            {
                int validSteps = 0;
                foreach (bool visibility in visibilities)
                {
                    _tab.SetTabVisibility(visibility, validSteps++);
                }

            }
        }

        internal void UpdateNumberOfEnabledSteps(int numberOfEnabledSteps)
        {
            _numberOfEnabledSteps = numberOfEnabledSteps;
        }

        /// <summary>
        /// Back, home and next move between steps, so each one is forwarded only after StepChanging
        /// approves it.
        /// </summary>
        void _wizard_BTNNextClick(object sender, EventArgs e)
        {
            if (StepChanging())
            {
                if (BTNNextClick != null)
                {
                    BTNNextClick(sender, e);
                }
            }
        }

        void _wizard_BTNHomeClick(object sender, EventArgs e)
        {
            if (StepChanging())
            {
                if (BTNHomeClick != null)
                {
                    BTNHomeClick(sender, e);
                }
            }
        }

        void _wizard_BTNBackClick(object sender, EventArgs e)
        {
            if (StepChanging())
            {
                if (BTNBackClick != null)
                {
                    BTNBackClick(sender, e);
                }
            }
        }

        /// <summary>
        /// Inner-bar buttons are passed straight to subscribers without a PageChanging check; the
        /// sender stays the wizard's original sender.
        /// </summary>
        void _wizard_BTNInnerPasteClick(object sender, EventArgs e)
        {
            if (BTNInnerPasteClick != null)
            {
                BTNInnerPasteClick(sender, e);
            }
        }

        void _wizard_BTNInnerNextClick(object sender, EventArgs e)
        {
            if (BTNInnerNextClick != null)
            {
                BTNInnerNextClick(sender, e);
            }
        }

        void _wizard_BTNInnerMoveUpClick(object sender, EventArgs e)
        {
            if (BTNInnerMoveUpClick != null)
            {
                BTNInnerMoveUpClick(sender, e);
            }
        }

        void _wizard_BTNInnerMoveDownClick(object sender, EventArgs e)
        {
            if (BTNInnerMoveDownClick != null)
            {
                BTNInnerMoveDownClick(sender, e);
            }
        }

        void _wizard_BTNInnerCopyClick(object sender, EventArgs e)
        {
            if (BTNInnerCopyClick != null)
            {
                BTNInnerCopyClick(sender, e);
            }
        }

        void _wizard_BTNInnerCutClick(object sender, EventArgs e)
        {
            if (BTNInnerCutClick != null)
            {
                BTNInnerCutClick(sender, e);
            }
        }

        void _wizard_BTNInnerBackClick(object sender, EventArgs e)
        {
            if (BTNInnerBackClick != null)
            {
                BTNInnerBackClick(sender, e);
            }
        }

        void _wizard_BTNInnerReArrangeClick(object sender, EventArgs e)
        {
            if (BTNInnerRearrangeClick != null)
            {
                BTNInnerRearrangeClick(sender, e);
            }
        }

        void _wizard_BTNInnerChangeSkinClick(object sender, EventArgs e)
        {
            if (BTNInnerChangeSkinClick != null)
            {
                BTNInnerChangeSkinClick(sender, e);
            }
        }

        /// <summary>
        /// Detaches every handler attached by AssignWizardEventHandlers and AssignTabEventHandlers.
        /// It must run while the fields are still set, because it checks each one for null.
        /// </summary>
        void UnassignEventHandlers()
        {
            if (_wizard != null)
            {
                _wizard.BTNBackClick -= _wizard_BTNBackClick;
                _wizard.BTNHomeClick -= _wizard_BTNHomeClick;
                _wizard.BTNNextClick -= _wizard_BTNNextClick;

                _wizard.BTNInnerBackClick -= _wizard_BTNInnerBackClick;
                _wizard.BTNInnerCutClick -= _wizard_BTNInnerCutClick;
                _wizard.BTNInnerMoveDownClick -= _wizard_BTNInnerMoveDownClick;
                _wizard.BTNInnerMoveUpClick -= _wizard_BTNInnerMoveUpClick;
                _wizard.BTNInnerNextClick -= _wizard_BTNInnerNextClick;
                _wizard.BTNInnerPasteClick -= _wizard_BTNInnerPasteClick;
                _wizard.BTNInnerCopyClick -= _wizard_BTNInnerCopyClick;
                _wizard.BTNInnerRearrangeClick -= _wizard_BTNInnerReArrangeClick;
                _wizard.BTNInnerChangeSkinClick -= _wizard_BTNInnerChangeSkinClick;
            }

            if (_tab != null)
            {
                _tab.SelectedIndexChanged -= _tab_SelectedIndexChanged;
            }
        }

        internal void SetBTGUIButtonsVisibility(bool visible)
        {
            if (_wizard == null)
            {
                return;
            }

            _wizard.SetInnerButtonBarVisiblity(visible);
        }

        /// <summary>
        /// Each nullable flag is passed unchanged to its matching wizard setter; what a null value
        /// means is decided by WizardManager. Returns at once in tab mode.
        /// </summary>
        internal void SetBTGUIButtonsEnabled(bool? backEnabled, bool? aheadEnabled, bool? upEnabled, bool? downEnabled, bool? copyEnabled
            , bool? cutEnabled, bool? pasteEnabled, bool? rearrangeEnabled, bool? changeSkinEnabled)
        {
            if (_wizard == null)
            {
                return;
            }

            _wizard.SetInnerBackButtonEnabled(backEnabled);
            _wizard.SetInnerNextButtonEnabled(aheadEnabled);
            _wizard.SetInnerUpButtonEnabled(upEnabled);
            _wizard.SetInnerDownButtonEnabled(downEnabled);
            _wizard.SetInnerPasteButtonEnabled(pasteEnabled);
            _wizard.SetInnerCutButtonEnabled(cutEnabled);
            _wizard.SetInnerCopyButtonEnabled(copyEnabled);
            _wizard.SetInnerRearrangeButtonEnabled(rearrangeEnabled);
            _wizard.SetInnerChangeSkinButtonEnabled(changeSkinEnabled);
        }

        /// <summary>
        /// Reads every tooltip from the localization keys each time, so calling it again picks up
        /// strings for the current language.
        /// </summary>
        internal void SetWizardTooltips()
        {
            if (_wizard == null)
            {
                return;
            }

            _wizard.SetBackButtonTooltip(Localize.GetString("wizard.tooltip.back"));
            _wizard.SetNextButtonTooltip(Localize.GetString("wizard.tooltip.next"));
            _wizard.SetHomeButtonTooltip(Localize.GetString("wizard.tooltip.home"));
            _wizard.SetInnerBackButtonTooltip(Localize.GetString("wizard.tooltip.innerback"));
            _wizard.SetInnerNextButtonTooltip(Localize.GetString("wizard.tooltip.innernext"));
            _wizard.SetInnerUpButtonTooltip(Localize.GetString("wizard.tooltip.innerup"));
            _wizard.SetInnerDownButtonTooltip(Localize.GetString("wizard.tooltip.innerdown"));
            _wizard.SetInnerCutButtonTooltip(Localize.GetString("wizard.tooltip.cut"));
            _wizard.SetInnerPasteButtonTooltip(Localize.GetString("wizard.tooltip.paste"));
            _wizard.SetInnerCopyButtonTooltip(Localize.GetString("wizard.tooltip.copy"));
            _wizard.SetInnerRearrangeButtonTooltip(Localize.GetString("wizard.tooltip.rearrange"));
            _wizard.SetInnerChangeSkinButtonTooltip(Localize.GetString("wizard.tooltip.changeskin"));
        }

        /// <summary>
        /// Renames pages by step id using freshly localized names. It goes over every step in the
        /// list, including steps hidden at construction that never got a page.
        /// </summary>
        internal void SetTabPageNames()
        {
            if (_tab == null || _stepList == null)
            {
                return;
            }

            foreach (Step step in _stepList)
            {
                _tab.ChangePageName(Localize.GetString(step.Name), step.Id);
            }
        }

        internal SDCStyle GetStyle
        {
            get
            {
                return _style;
            }
        }

        /// <summary>
        /// Picks the control from _style, not from which constructor ran. If the style names the
        /// manager that was not created, the property returns null. Both managers are WPF
        /// UserControl types.
        /// </summary>
        internal System.Windows.Controls.UserControl NavigationControl
        {
            get
            {
                switch (_style)
                {
                    case SDCStyle.Tab:
                        return _tab;
                    case SDCStyle.Wizard:
                        return _wizard;
                    default:
                        return null;
                }
            }
        }

        /// <summary>
        /// Veto hook for step changes: StepChanging treats a false return as "stay on the current
        /// step".
        /// </summary>
        internal event PageChangingEventHandler PageChanging;
        internal event EventHandler BTNInnerBackClick;
        internal event EventHandler BTNInnerNextClick;
        internal event EventHandler BTNInnerMoveUpClick;
        internal event EventHandler BTNInnerMoveDownClick;
        internal event EventHandler BTNInnerCutClick;
        internal event EventHandler BTNInnerPasteClick;
        internal event EventHandler BTNInnerCopyClick;
        internal event EventHandler BTNInnerRearrangeClick;
        internal event EventHandler BTNInnerChangeSkinClick;
        internal event EventHandler BTNBackClick;
        internal event EventHandler BTNHomeClick;
        internal event EventHandler BTNNextClick;
        /// <summary>
        /// Raised with the new tab index after a tab change is accepted; the wizard path never
        /// raises it.
        /// </summary>
        internal event SelectedIndexChangedEventHandler SelectedIndexChanged;

        /// <summary>
        /// Only drops the references; handlers stay attached. Afterwards the update methods return
        /// early and NavigationControl returns null.
        /// </summary>
        internal void Dispose()
        {
            _wizard = null;
            _tab = null;
        }

        /// <summary>
        /// With no subscriber the change is allowed. With several subscribers, C# multicast rules
        /// mean only the last handler's return value decides.
        /// </summary>
        bool StepChanging()
        {
            return PageChanging == null || PageChanging();
        }

        /// <summary>
        /// Fixed at construction and checked by the shared constructor to be Wizard or Tab.
        /// </summary>
        readonly SDCStyle _style;

        /// <summary>
        /// Exactly one of _wizard and _tab is set by the constructors; the other stays null.
        /// </summary>
        WizardManager _wizard;
        TabManager _tab;
        readonly List<Step> _stepList;

        /// <summary>
        /// Denominator of the wizard step label, for example "3 of 5" when this is 5.
        /// </summary>
        int _numberOfEnabledSteps;
        int _numberOfValidSteps;

        /// <summary>
        /// Last tab index approved by PageChanging, starting at 0.
        /// </summary>
        int _selectedPageIndex;

        /// <summary>
        /// True only while the tab handler puts back a vetoed selection.
        /// </summary>
        bool _silent;
    }
}
