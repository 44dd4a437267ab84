/*
 * Keeps an ordered list of SingleStep groups and the index of the group currently shown. A group
 * with one control is a plain page. A group with several controls holds alternatives and is
 * entered only through its selected control. The move methods skip disabled groups, update
 * _currentIndex and return the control to show. _currentIndex starts at -1, so SetCurrentIndex has
 * to be called before moving.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager.GUI.Steps;

namespace CalraVia.Protocol.ProtocolManager.GUI.Service
{
    class Steps
    {
        private List<SingleStep> _steps;
        private int _currentIndex;

        internal int Count
        {
            get { 
                return _steps.Count;
            }
        }

        internal Steps()
        {
            _steps = new List<SingleStep>();
            _currentIndex = -1;
        }

        /// <summary>
        /// Returns a new list each time; changes to it do not affect the groups.
        /// </summary>
        internal List<Control> GetStepList()
        {
            List<Control> ctrls = new List<Control>();
            foreach (SingleStep ctrl in _steps)
            {
                ctrls.AddRange(ctrl.GetControls);
            }
            return ctrls;
        }

        internal void AddSingleStep(SingleStep step)
        {
            this._steps.Add(step);
        }

        internal void AddSingleSteps(List<SingleStep> steps)
        {
            this._steps.AddRange(steps);
        }

        /// <summary>
        /// Only the group at position 0 gets true; every control of each later group gets false.
        /// </summary>
        internal void SetFirst()
        {
            bool first = true;
            foreach (var s in _steps)
            {
                s.SetFirst(first);
                first = false;
            }
        }

        internal SingleStep GetFirstStep()
        {
            if (_steps.Count > 0)
            {
                return _steps[0];
            }
            return null;

        }

        /// <returns>-1 if not found, index otherwise</returns>
        internal int GetStepIndex(Control control)
        {
            int index = 0;
            foreach (var s in _steps)
            {
                if (s.Contains(control))
                {
                    return index;
                }
                index++;
            }
            return -1;
        }

        /// <summary>
        /// Returns null for negative indexes and for indexes at or beyond Count.
        /// </summary>
        internal SingleStep GetStepFromIndex(int index)
        {
            if (index < 0)
            {
                return null;
            }
            if (_steps.Count >= index + 1)
            {
                return _steps[index];
            }
            return null;
                 
        }

        internal void SetCurrentIndex(int index)
        {
            _currentIndex = index;
        }

        /// <summary>
        /// Walks backward and stops at the first enabled group with a single control, so
        /// multi-control groups are never returned. For example, with groups [CommType], [Ethernet,
        /// USB], [DataTransfer] and current index 2: index 1 is skipped, index 0 breaks the loop
        /// with prevIndex at -1, so the index is set to 0 and CommType is returned. If the loop
        /// runs out instead, ss is the group at index 0 and its first control is returned anyway.
        /// </summary>
        internal Control MoveToPreviousStep()
        {
           
            int prevIndex = _currentIndex - 1;
            if (prevIndex < 0)
            {
                 return null;
            }
            
            SingleStep ss= null;
            while (prevIndex >= 0)
            {
                ss = GetStepFromIndex(prevIndex);
                prevIndex--;
                if (ss != null)
                {
                    if (!ss.IsEnabled())
                    {
                        continue;
                    }
                }
                if (ss != null && ss.IsUnique())
                {
                    break;
                }
            }
            if (ss == null)
            {
                return null;
            }
            Control ctrl = ss.GetFirstControl();
            if (ctrl != null)
            {
                SetCurrentIndex(prevIndex + 1);
                return ctrl;
            }
            else
            {
                return null;
            }
        }




        /// <summary>
        /// Walks forward past disabled groups. A single-control group stops the walk and its
        /// control is returned. A multi-control group returns its selected control, or is skipped
        /// if none is selected. nextIndex has already been incremented, hence the minus one. If the
        /// current index is already the last, ss stays null and null is returned. If the walk ends
        /// without a match, the last examined group's first control is returned and the index
        /// becomes Count - 1.
        /// </summary>
        internal Control MoveToNextStep()
        {
            int nextIndex = _currentIndex + 1;
            SingleStep ss = null;
            while (nextIndex <= this.Count - 1)
            {
                ss = this.GetStepFromIndex(nextIndex);
                nextIndex++;
                if (!ss.IsEnabled())
                {
                    continue;
                }
                if (ss.IsUnique())
                {
                    break;
                }

                if (ss.GetSelectedControl() == null)
                {
                    continue;
                }

                this.SetCurrentIndex(nextIndex - 1);
                return ss.GetSelectedControl();

            }
            if (ss == null)
            {
                return null;
            }
            Control ctrl = ss.GetFirstControl();
            if (ctrl != null)
            {
                SetCurrentIndex(nextIndex - 1);
                return ctrl;
            }
            else
            {
                return null;
            }
            
        }

        /// <summary>
        /// Returns the index of the group that was changed so the caller can clear it later, or -1
        /// if the control is in no group.
        /// </summary>
        internal int SetSelectedControl(Control c)
        {
            int index = GetStepIndex(c);
            if (index < 0)
            {
                return -1;
            }
            SingleStep ss = GetStepFromIndex(index);
            ss.SetSelectedControl(c);
            return index;
        }

        /// <summary>
        /// Callers pass only indexes of 0 or more that came from SetSelectedControl. For any other
        /// index, GetStepFromIndex returns null.
        /// </summary>
        internal void ResetSelectedControl(int index)
        {
            SingleStep ss = GetStepFromIndex(index);
            ss.ResetSelectedControl();
        }
    }


    class SingleStep
    {
        
        private List<Control> _controls;
        internal List<Control> GetControls
        {
            get
            {
                return _controls;
            }
        }

        /// <summary>
        /// Remains null until SetSelectedControl is given one of this group's own controls; other
        /// controls are ignored.
        /// </summary>
        private Control _selectedControl;
        /// <summary>
        /// Starts true and changes only through SetDisabled and SetEnabled; disabled groups are
        /// skipped in both directions.
        /// </summary>
        private bool _enabled;

        internal SingleStep(List<Control> controls) : this()
        {            
            _controls.AddRange(controls);
        }

        internal SingleStep(Control control) : this()
        {       
            _controls.Add(control);
        }

        internal SingleStep()
        {            
            _controls = new List<Control>();           
            _selectedControl = null;
            _enabled = true;
        }

        internal void AddControls(List<Control> ctrls)
        {
            _controls.AddRange(ctrls);
        }

        internal void AddControl(Control ctrl)
        {
            _controls.Add(ctrl);
        }

        /// <summary>
        /// Controls that do not derive from Step are left untouched.
        /// </summary>
        internal void SetFirst(bool first)
        {
            foreach (Control c in this.GetControls)
            {
                if (c is Step)
                {
                    (c as Step).SetFirst(first);
                }
            }
        }

        /// <summary>
        /// An empty group is not unique, so a group without controls is treated like an unselected
        /// alternative group when moving forward.
        /// </summary>
        internal bool IsUnique()
        {
            return _controls.Count == 1;
        }

        internal Control GetFirstControl()
        {
            if (_controls.Count > 0)
            {
                return _controls[0];
            }
            return null;
        }

        internal bool Contains(Control control)
        {
            if (control == null || _controls.Count == 0)
            {
                return false;
            }
            return _controls.Contains(control);
        }

        internal void SetSelectedControl(Control control)
        {
            if (_controls.Contains(control))
            {
                _selectedControl = control;
            }
        }

        internal Control GetSelectedControl()
        {
            return _selectedControl;
        }

        internal void ResetSelectedControl()
        {
            _selectedControl = null;
        }

        /// <summary>
        /// For a multi-control group this returns null until a control has been selected.
        /// </summary>
        internal Control GetControl()
        {
            if (IsUnique())
            {
                return GetFirstControl();
            }
            return GetSelectedControl();
        }

        internal bool IsEnabled()
        {
            return _enabled;
        }

        internal void SetDisabled()
        {
            _enabled = false;
        }

        internal void SetEnabled()
        {
            _enabled = true;
        }
    }

}
