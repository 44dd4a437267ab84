/*
 * Wraps a property grid so that the parameters of the selected model node can be shown and edited.
 * The constructor builds the grid from the shared Entities model and only then subscribes to the
 * grid's value-request, value-change and button-click events. Each edit is turned into a
 * ParameterModified notification that carries the owning Node, the Parameter and the text the grid
 * displays. Button clicks on plugin parameters are passed to the PluginCallRequired callback, and
 * clicks on counter parameters reset the value. Draw and refresh requests may come from any
 * thread, because they are marshalled onto the grid's thread first.
 */
using System;
using System.Windows.Forms;
using CalraVia.GalviVex.Model;
using VisualHint.SmartPropertyGrid;
using CalraVia.GalviVex.Events;
using CalraVia.GalviVex.Localization;
using System.Xml;
using CalraVia.SdcComponent;
using System.Diagnostics.CodeAnalysis;
using CalraVia.GalviVex.StaticGrid;
using CalraVia.GalviVex.StaticGrid.Builder;
using CalraVia.GalviVex.Gui;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;

namespace CalraVia.GalviVex.Managers
{
	/// <summary>
	/// Implements IGalviVexControl; GetControl returns the grid itself, so the hosting form embeds
	/// the same object this class drives.
	/// </summary>
	internal class PropertyGridManager : IGalviVexControl
	{
		/// <summary>
		/// Raised with the exception whenever handling a grid button click fails; if nothing
		/// subscribes, the exception is swallowed.
		/// </summary>
		internal event SDCErrorCollectedEventHandler ErrorCollected;
		/// <summary>
		/// Raised after every edit with the owning node, the parameter and the grid's display
		/// string.
		/// </summary>
		internal event ParameterModifiedEventHandler ParameterModified;
		/// <summary>
		/// Asked to run a plugin for a parameter; a true result means the out value should replace
		/// the grid value.
		/// </summary>
		internal event PluginCallRequiredCallback PluginCallRequired;
		/// <summary>
		/// Assigned once in the constructor and never replaced, so every member works on the same
		/// grid instance.
		/// </summary>
		readonly PGParametersManager _pGrid = null;
		readonly Entities _modelReference = null;
		readonly PGImagesContainer _imgContainer = null;

        #region Constructor
        internal PropertyGridManager(Entities modelReference, PGImagesContainer imgContainer, bool showHelp ,bool applyStyle)
		{
            _modelReference = modelReference;
			_imgContainer = imgContainer;
            _pGrid = new PGParametersManager(applyStyle, showHelp);
            // The grid is filled from the model before the handlers are attached, so nothing done
            // while building reaches this manager's change handlers.
            PGParamsMgrBuilder.Build(_pGrid, _modelReference);
                                
            _pGrid.ResetTags();
			_pGrid.SetCommentVisibility(showHelp);
			// Subscribing last means that every later edit is routed through
			// ParameterHasBeenModified.
			AssignEventHandler();
		}
        #endregion

        #region Event Handler
        
        private void AssignEventHandler()
        {
            if (_pGrid == null)
                return;

			_pGrid.PropertyButtonIsClicked += new PropertyButtonClickedCallback(GridPropertyButtonClicked);
			_pGrid.PropertyChanged += new VisualHint.SmartPropertyGrid.PropertyGrid.PropertyChangedEventHandler(GridPropertyChanged);
			_pGrid.DisplayValuesNeeded += new DisplayValuesNeededCallback(GridDisplayValuesNeeded);
        }

		private void UnassignEventHandler()
        {
            if (_pGrid == null)
                return;
			// Removal with new delegate instances works because delegate equality compares the
			// target and method, not the instance.
			_pGrid.PropertyButtonIsClicked -= new PropertyButtonClickedCallback(GridPropertyButtonClicked);
			_pGrid.PropertyChanged -= new VisualHint.SmartPropertyGrid.PropertyGrid.PropertyChangedEventHandler(GridPropertyChanged);
			_pGrid.DisplayValuesNeeded -= new DisplayValuesNeededCallback(GridDisplayValuesNeeded);
        }

		private void GridDisplayValuesNeeded(DisplayedValuesNeededEventArgs e)
        {
			// Values are produced on demand by the builder from the current model rather than
			// stored in the grid.
			PGParamsMgrBuilder.PopulateValue(_pGrid, e, _modelReference);
        }

		private void GridPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
			ParameterHasBeenModified(e.PropertyEnum);
        }
		
        private void GridPropertyButtonClicked(PropertyButtonClickedEventArgs e, string parameterId)
        {
            // Any exception while resolving the parameter or handling the click is reported
            // through ErrorCollected instead of reaching the grid.
            try
            {
				Parameter parameter = _modelReference.GetParameter(parameterId);
				switch (parameter.Content.Type)
				{
					case ModelEntityType.Plugin:
						ShowPluginDialog(e, parameter);
						break;
					case ModelEntityType.Counter:
						((PropertyEnumerator)e.PropertyEnum).Property.Value.SetValue("0");
						ParameterHasBeenModified(e.PropertyEnum);
						break;
					default:
						break;
				}
            }
            catch (Exception ex)
            {
                if (ErrorCollected != null)
                    ErrorCollected(this, ex);
            }
		}

		private void ShowPluginDialog(PropertyButtonClickedEventArgs e ,Parameter p)
		{
			// With no plugin handler attached, the click does nothing.
			if (PluginCallRequired == null)
				return;

			string value = default(string);
			string externalResource = default(string);

			// The grid is changed and the edit reported only when the callback returns true;
			// otherwise the dialog result is discarded.
			if(PluginCallRequired(p, out value, out externalResource))
			{
				((PropertyEnumerator)e.PropertyEnum).Property.Value.SetValue(value);
				ParameterHasBeenModified(e.PropertyEnum);
			}
		}

		/// <summary>
		/// Maps the grid's numeric property id back to the model parameter id, then finds the
		/// parameter and the node that owns it.
		/// </summary>
		private void ParameterHasBeenModified(PropertyEnumerator propEnum)
		{
			//get the corrisponding modeEntity and send to manager
			int idProperty = propEnum.Property.Id;
			string id = _pGrid.GetIdParameter(idProperty);
            Parameter param = _modelReference.GetParameter(id);
            Node prpNode = _modelReference.GetNode(_modelReference.GetNodeIdByParameterId(id));

			// When the node keeps grid status, the id of the topmost visible property is stored on
			// it at the moment of the edit.
			if (prpNode.Status is PgStatusInformation)
			{
				int firstVisiblePropertyId = _pGrid.GetFirstDisplayedPropertyId();
				(prpNode.Status as PgStatusInformation).FirstVisiblePropertyId = firstVisiblePropertyId;
			}

            

            if (ParameterModified != null)
                ParameterModified(prpNode, param, propEnum.Property.Value.DisplayString);
		}
		#endregion
		
		#region Dispose
		internal void Dispose()
        {
            // Handlers are detached before the grid is disposed, so a disposing grid cannot call
            // back into this manager.
            UnassignEventHandler();
            if (_pGrid != null)
                _pGrid.Dispose();
        }
		#endregion
		
		#region Visibility
		internal void SetVisibility(bool visible)
        {
			if (_pGrid != null)
                _pGrid.Visible = visible;
        }
		#endregion
		
		#region Draw Operations

		delegate void SafeDrawCallBack(GalviVexManager manager,Node prpNode, ModelEntity selectedEntity);
		internal void SafeDraw(GalviVexManager manager,Node prpNode, ModelEntity selectedEntity)
		{
			// Called from a thread other than the grid's, Invoke re-enters SafeDraw on the grid's
			// thread and blocks the caller until drawing finishes.
			if (_pGrid.InvokeRequired)
			{
				SafeDrawCallBack safeDraw = new SafeDrawCallBack(this.SafeDraw);
				_pGrid.Invoke(safeDraw,new object[]{manager ,prpNode, selectedEntity});
			}
			else
			{
				Draw(manager ,prpNode, selectedEntity);
			}
		}
		private void Draw(GalviVexManager manager, Node prpNode, ModelEntity selectedEntity)
		{
			// Rebuilds the grid for the given node, reapplies the property images, and then moves
			// focus to the selected entity's parameter when one is given.
			PGParamsMgrBuilder.DrawGridBasedOnSelectedNodeId(manager, _pGrid, _modelReference, prpNode);
			PGUtil.SetPropertyImgList(_pGrid, _imgContainer, _modelReference);
			if (selectedEntity != null)
			{
				_pGrid.SetFocusOnProperty(selectedEntity.Pid);
			}
		}

		internal void SetFocusOnAPropertyOfPropertyGrid(string parameterId)
		{
			if (_pGrid != null)
			{
				_pGrid.SetFocusOnProperty(parameterId);
			}
		}

		internal void SetCategoryText(string catId,string value)
		{
			if (_pGrid != null)
			{
				_pGrid.SetCategoryText(catId, value);
			}
		}

        internal void SetPropertyFontBold(int idProperty, bool bold)
        {
            if (_pGrid != null)
            {
                _pGrid.SetPropertyFontBold(idProperty, bold);
            }
        }



        #endregion
		
		#region Category mapping

		internal void AddCategoryMapping(string categoryId)
		{
			if (_pGrid != null)
			{
				_pGrid.AddPropertyCategoryMapping(categoryId);
			}
		}

		internal void AddParameterMapping(string parameterId)
		{
			if (_pGrid != null)
			{
				_pGrid.AddPropertyParameterMapping(parameterId);
			}
		}

		#endregion

		#region Wait Operations
		internal void StartWait()
        {
            if (_pGrid != null)
                _pGrid.UseWaitCursor = true;
        }
        
        internal void EndWait()
        {
            if (_pGrid != null)
                _pGrid.UseWaitCursor = false;
        }
		#endregion

		#region Get Controls
		internal Control GetControl()
        {
            return this._pGrid;
        }
		#endregion

		#region Update and Refresh

		delegate void SafeUpdateAndRefreshCallback();
		internal void SafeUpdateAndRefresh()
		{
			// Uses the same marshalling pattern as SafeDraw, with no arguments.
			if (_pGrid.InvokeRequired)
			{
				SafeUpdateAndRefreshCallback safeDraw = new SafeUpdateAndRefreshCallback(this.SafeUpdateAndRefresh);
				_pGrid.Invoke(safeDraw);
			}
			else
			{
				UpdateAndRefresh();
			}
		}

		private void UpdateAndRefresh()
		{
			if (_pGrid != null)
			{
				// Update paints any pending invalid regions at once, and Refresh then invalidates
				// and repaints the whole control.
				_pGrid.Update();
				_pGrid.Refresh();
			}
		}
		#endregion

		internal void ExecAllInit(XmlDocument projectXml, GalviVexManager manager, out bool thereAreModifications)
		{
			// Runs the model's init events, passing Event.MaxCycle, and reports through
			// thereAreModifications whether they changed anything; the grid is then refreshed to
			// show the current values.
			EventsManager.ExecAllInit(Event.MaxCycle, _modelReference, projectXml, manager,out thereAreModifications);

            if (_pGrid != null)
            {
                _pGrid.RefreshProperties();
            }
		}

        public bool GetInvokeRequired()
        {
            return _pGrid.InvokeRequired;
        }

        internal void ResetAllPropertyFont()
        {
            if(_pGrid != null)
            {
                _pGrid.ResetAllPropertyFont();
            }
           
        }

		/// <summary>
		/// Stores the grid's first visible property id on a node before the grid moves elsewhere;
		/// an empty id, an unknown node or a node without grid status is ignored.
		/// </summary>
		internal void SaveNodeStatus(string nodeId)
		{
			if (string.IsNullOrEmpty(nodeId))
				return;

			Node theNode = _modelReference.GetNode(nodeId);
			if (theNode == null)
				return;

			if (theNode.Status is PgStatusInformation)
			{
				int firstVisiblePropertyId = _pGrid.GetFirstDisplayedPropertyId();
				(theNode.Status as PgStatusInformation).FirstVisiblePropertyId = firstVisiblePropertyId;
			}
		}
	}
}
