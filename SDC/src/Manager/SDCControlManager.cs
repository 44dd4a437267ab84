/*
 * Drives the layout of an SDC WPF control: it re-raises the control's Closed, Minimized and
 * ControlWidthChanged events as its own, fills the control-area grid with column definitions and
 * child controls, and places a navigation control in the layout panel. Windows Forms controls are
 * wrapped in a WindowsFormsHost before they enter the WPF tree. One Docking split container is
 * created during construction and reused until Dispose. It supplies the two panes that
 * AddControlToSplitContainer fills and that FormatSplitContainer sizes. The layout methods set the
 * control area's row and row span for each SDCMode, and Dispose detaches the event relays and
 * drops the control and docking references.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms.Integration;
using CalraVia.GUI.Template.v2;
using CalraVia.GUIMasterCommon;
using CalraVia.SDC.Gui;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Model;
using CalraVia.SDC.Utility;
using CalraVia.Core.Exceptions;

using CalraVia.SdcComponent;

namespace CalraVia.SDC.Manager
{
    /// <summary>
    /// Class to manage SDC GUI functionalities
    /// </summary>
    internal class SDCControlManager
    {
        #region Delegates & Events
        /// <summary>
        /// Raised by the relay handlers below, which pass along the SDC control, not this manager,
        /// as sender.
        /// </summary>
        internal event EventHandler SdcClosed;
        internal event EventHandler SdcMinimized;
        internal event EventHandler ControlWidthChanged;
        #endregion

        #region Private Properties
        private SDCControl _sdc;
        /// <summary>
        /// Single split container shared by all split-container methods; Init creates it and
        /// Dispose sets it back to null, so those methods need a call before Dispose.
        /// </summary>
        Docking _theDocking = null;
        /// <summary>
        /// Both grids are taken from the SDC control in the constructor and are readonly, so they
        /// stay set even after Dispose.
        /// </summary>
        readonly System.Windows.Controls.Grid _sdcLayoutPanel;
        readonly System.Windows.Controls.Grid _controlArea;
        #endregion

        #region Internal Properties

        /// <summary>
        /// The reference to the SDC wpf control
        /// </summary>
        internal SDCControl Sdc
        {
            get
            {
                return _sdc;
            }
        }

        #endregion

        #region Constructor
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="sdc"></param>
        internal SDCControlManager(SDCControl sdc)
        {
            // A missing layout panel or control area stops construction with a localized
            // internal-error BTException before any field is assigned.
            if (sdc.SDCLayoutPanel == null
                 || sdc.ControlArea == null
                 || sdc == null)
            {
                throw new CalraVia.Core.Exceptions.BTException(Localize.GetString("err.internalError"));
            }
            _controlArea = sdc.ControlArea;

            _sdcLayoutPanel = sdc.SDCLayoutPanel;

            _sdc = sdc;

            // sdc control event handlers
            AssignSdcEventHandlers();

            // Creates the Docking that the split-container methods rely on.
            Init();
        }
        #endregion

        #region Event Handlers
        /// <summary>
        /// Each relay checks for subscribers first, since invoking an event with none attached
        /// would dereference null.
        /// </summary>
        private void _sdc_Minimized(object sender, EventArgs e)
        {
            if (SdcMinimized != null)
            {
                SdcMinimized(sender, e);
            }
        }

        private void _sdc_Closed(object sender, EventArgs e)
        {
            if (SdcClosed != null)
            {
                SdcClosed(sender, e);
            }
        }

        private void _sdc_ControlWidthChanged(object sender, EventArgs e)
        {
            if (ControlWidthChanged != null)
            {
                ControlWidthChanged(sender, e);
            }
        }
        #endregion

        #region Internal Methods

        void Init()
        {
            InitSplitContainer();
        }
        internal void InitSplitContainer()
        {
            // Only creates a Docking when none exists, so repeated calls keep the same instance
            // and whatever its panes already hold.
            if (_theDocking == null)
            {
                _theDocking = new Docking();
            }

        }
        private void AssignSdcEventHandlers()
        {
            if (_sdc == null)
            {
                return;
            }

            _sdc.Closed += new EventHandler(_sdc_Closed);
            _sdc.Minimized += new EventHandler(_sdc_Minimized);
            _sdc.ControlWidthChanged += new EventHandler(_sdc_ControlWidthChanged);
        }

        private void UnassignSdcEventHandlers()
        {
            if (_sdc == null)
            {
                return;
            }

            // Removing fresh delegate instances works because delegates compare equal when target
            // and method match; the null guard makes a call after Dispose do nothing.
            _sdc.Closed -= new EventHandler(_sdc_Closed);
            _sdc.Minimized -= new EventHandler(_sdc_Minimized);
            _sdc.ControlWidthChanged -= new EventHandler(_sdc_ControlWidthChanged);
        }

        internal void SetControlAreaRowSpan(int rowSpan)
        {
            Grid.SetRowSpan(_controlArea, rowSpan);
        }
        internal void SetControlAreaRow(int row)
        {
            Grid.SetRow(_controlArea, row);
        }
        internal void SetBusy(bool busy)
        {
            if (_sdc != null)
            {
                _sdc.SetBusy(busy);
            }
        }
        internal void ClearColumnsStyleFromControlArea()
        {
            _controlArea.ColumnDefinitions.Clear();
        }
        private void AddColumnStyle(ColumnDefinition columnStyle)
        {
            _controlArea.ColumnDefinitions.Add(columnStyle);
        }
        /// <summary>
        /// Translates a Windows Forms sizing rule into a WPF column: Absolute gives a pixel width,
        /// AutoSize an auto column that ignores width, and Percent a star width of width/100. Star
        /// values are relative, so Percent 25 and 75 give 0.25* and 0.75*, a 1:3 split of the
        /// remaining space. Any other SizeType adds no column.
        /// </summary>
        internal void AddColumnStyle(System.Windows.Forms.SizeType sizeType, float width)
        {
            switch (sizeType)
            {
                case System.Windows.Forms.SizeType.Absolute:
                    AddColumnStyle(new ColumnDefinition() { Width = new GridLength(width) });
                    break;

                case System.Windows.Forms.SizeType.AutoSize:
                    AddColumnStyle(new ColumnDefinition() { Width = new GridLength(1, GridUnitType.Auto) });
                    break;

                case System.Windows.Forms.SizeType.Percent:
                    AddColumnStyle(new ColumnDefinition() { Width = new GridLength(width / 100, GridUnitType.Star) });
                    break;

                default:
                    break;
            }
        }

        internal void AddControl(object ctrl, int column, int row)
        {
            // Only the first child found in the same row and column is removed; breaking right
            // after the removal means the shifted indexes are never read.
            for (int i = 0; i < _controlArea.Children.Count; i++)
            {
                if (Grid.GetRow(_controlArea.Children[i]) == row
                    &&
                    Grid.GetColumn(_controlArea.Children[i]) == column)
                {
                    _controlArea.Children.Remove(_controlArea.Children[i]);
                    break;
                }
            }
            // ctrl must be either a Windows Forms Control, which is hosted in a new
            // WindowsFormsHost, or a WPF Control; any other object fails the cast below.
            if (ctrl is System.Windows.Forms.Control)
            {
                System.Windows.Forms.Integration.WindowsFormsHost wfh = new System.Windows.Forms.Integration.WindowsFormsHost();
                wfh.Child = ctrl as System.Windows.Forms.Control;

                _controlArea.Children.Add(wfh);
                Grid.SetColumn(wfh, column);
                Grid.SetRow(wfh, row);
            }
            else
            {
                _controlArea.Children.Add((Control)ctrl);
                Grid.SetColumn((Control)ctrl, column);
                Grid.SetRow((Control)ctrl, row);
            }
        }

        internal void AddControl(object ctrl, int column)
        {
            AddControl(ctrl, column, 0);
        }

        /// <summary>
        /// Goes through AddControl at row 0, so it replaces any child already in that cell.
        /// </summary>
        internal void AddSplitContainer(Docking c, int column)
        {
            AddControl(c, column, 0);
        }

        /// <summary>
        /// Adds the shared Docking at row 0 without clearing the cell; WPF rejects an element that
        /// already has a parent, so it must be removed (RemoveSplitContainer or
        /// ClearControlsFromControlArea) before it is added again.
        /// </summary>
        internal void AddSplitContainer(int column)
        {
            _controlArea.Children.Add(_theDocking);
            Grid.SetColumn(_theDocking, column);
            Grid.SetRow(_theDocking, 0);
        }

        /// <summary>
        /// Fixed width uses Panel1StartSize as pixels; any other width type reads it as a
        /// percentage of the control area's ActualWidth, e.g. 800 wide and 30 gives 240. The choice
        /// follows the column's WType, not Panel1WidthType, and only radSplitContainer1's width is
        /// set.
        /// </summary>
        internal void FormatSplitContainer(SplitterColumn splitterColumn)
        {
            double panel1Width;
            if (splitterColumn.WType == WidthType.Fixed)
            {
                panel1Width = splitterColumn.Panel1StartSize;
            }
            else
            {
                panel1Width = (GetControlAreaWidth() * splitterColumn.Panel1StartSize) / 100.0;
            }
            _theDocking.radSplitContainer1.Width = panel1Width;
        }

        internal void AddControlToSplitContainer(object control, int panel)
        {
            Telerik.Windows.Controls.RadPane rpane;
            // Panel 1 selects radPane1; any other number, including 0 or 3, selects radPane2.
            switch (panel)
            {
                case 1:
                    rpane = _theDocking.radPane1;
                    break;
                default:
                    rpane = _theDocking.radPane2;
                    break;
            }
            rpane.Content = null;

            // A UserControl goes in directly; anything else is cast to a Windows Forms Control and
            // hosted, so other WPF elements fail the cast.
            if (control is UserControl)
            {
                rpane.Content = control;
            }
            else
            {
                WindowsFormsHost wndFormsHost = new WindowsFormsHost();
                wndFormsHost.Child = (System.Windows.Forms.Control)control;
                rpane.Content = wndFormsHost;
            }
        }

        internal void RemoveSplitContainerControls()
        {
            // Empties both panes but leaves the Docking itself in the grid.
            _theDocking.radPane1.Content = null;
            _theDocking.radPane2.Content = null;
            
        }

        internal void RemoveSplitContainer(Docking c)
        {
            _controlArea.Children.Remove(c);
        }

        internal void ClearControlsFromControlArea()
        {
            _controlArea.Children.Clear();
        }
        /// <summary>
        /// ActualWidth is the rendered width and stays 0 until the grid has been laid out, so
        /// percentage sizing in FormatSplitContainer yields 0 before that.
        /// </summary>
        internal double GetControlAreaWidth()
        {
            return _controlArea.ActualWidth;
        }
        /// <summary>
        /// Places the element in row 2, column 0, spanning three columns of the layout panel; the
        /// tab and wizard layouts call this after moving the control area off that row.
        /// </summary>
        internal void AddNavigationControl(UserControl navigationElement)
        {
            _sdcLayoutPanel.Children.Add(navigationElement);
            Grid.SetColumn(navigationElement, 0);

            Grid.SetRow(navigationElement, 2);
            Grid.SetColumnSpan(navigationElement, 3);
        }
        internal void Show()
        {
            _sdc.Visibility = Visibility.Visible;
        }
        /// <summary>
        /// Collapsed, unlike Hidden, also gives up the element's layout space.
        /// </summary>
        internal void Hide()
        {
            _sdc.Visibility = Visibility.Collapsed;
        }
        /// <summary>
        /// Collects each component's TheControl in list order; a null list throws.
        /// </summary>
        internal List<object> GetUserControlsListFromSdcComponentList(List<SDCComponent> sdcComponents)
        {
            List<object> rList = new List<object>();
            sdcComponents.ForEach(delegate(SDCComponent sdcComponent)
            {
                rList.Add(sdcComponent.TheControl);
            }
              );
            return rList;
        }

        /// <summary>
        /// Sets SDC layout to 
        /// Static sdc
        /// One step sdc
        /// Tab mode
        /// </summary>
        /// <param name="mode">Either Static or Dynamic</param>
        internal void SetSingleStepLayout(SDCMode mode)
        {
            // Static covers rows 0 to 2 (row 0, span 3); any other mode covers rows 1 and 2 (row
            // 1, span 2).
            SetControlAreaRowSpan(mode == SDCMode.Static ? 3 : 2);
            SetControlAreaRow((mode == SDCMode.Static) ? 0 : 1);
        }

        /// <summary>
        /// Called while closing SDC
        /// To dispose off all control references and event handlers
        /// </summary>
        internal void Dispose()
        {
            // The null check makes a second call a no-op; the grids keep their children, and the
            // Docking is not removed from them.
            if (_sdc == null)
            {
                return;
            }
            UnassignSdcEventHandlers();
            _theDocking = null;
            _sdc = null;
        }

        /// <summary>
        /// Sets the sdc layout for Multi Step Navigation (Tab approach)
        /// Static sdc
        /// Tabbed SDC
        /// </summary>
        /// <param name="navigationManager">Navigation Manager</param>
        /// <param name="mode">Dynamic/Static</param>
        internal void SetTabLayout(NavigationManager navigationManager, SDCMode mode)
        {
            // Static covers rows 0 and 1, any other mode only row 1; either way row 2 stays free
            // for the navigation control added next.
            SetControlAreaRowSpan((mode == SDCMode.Static) ? 2 : 1);
            SetControlAreaRow((mode == SDCMode.Static) ? 0 : 1);

            AddNavigationControl(navigationManager.NavigationControl);
        }

        /// <summary>
        /// Sets the sdc layout for Multi Step Navigation (Wizard approach)
        /// Static sdc
        /// Wizard SDC
        /// </summary>
        /// <param name="navigationManager">Navigation Manager</param>
        /// <param name="mode">Dynamic/Static</param>
        internal void SetWizardLayout(NavigationManager navigationManager, SDCMode mode)
        {
            // Same row arrangement as SetTabLayout, again keeping row 2 free for navigation.
            SetControlAreaRowSpan((mode == SDCMode.Static) ? 2 : 1);
            SetControlAreaRow((mode == SDCMode.Static) ? 0 : 1);

            AddNavigationControl(navigationManager.NavigationControl);
        }
        #endregion
    }
}
