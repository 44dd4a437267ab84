/*
 * A WPF control that shows one image chosen from a set of parameter-driven conditions. An optional
 * description label sits beside it. The XML constructor reads grid position, conditions and
 * values, and records which parameter ids to watch in Model.IdNeeded. The label and a Viewbox
 * holding the image are added to the dock panel, and both are bound to Model. Each Update copies
 * the watched parameters from a table into _values or the description. It then calls
 * EvaluateConditions, which sets Model.Value to the image path of the first condition whose
 * required values all match.
 */
using System;
using System.Xml;
using System.Collections;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using CalraVia.Core.Resources;
using CalraVia.Core.Logging;
using CalraVia.GUI.ValuesMonitor.Common;
using CalraVia.GUI.ImageComponent.Util;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Utils;
using System.IO;

namespace CalraVia.GUI.ValuesMonitor.ImageComponent.GUI
{
    /// <summary>
    /// Interaction logic for ImageComponent.xaml
    /// </summary>
    public partial class ImageComponent : UserControl, IUpdatable
    {
        private const string TAG_COLUMN = "COLUMN";
        private const string TAG_ROW = "ROW";
        private const string TAG_TYPE_DESCRIPTION = "TYPE_DESCRIPTION";
        private const string TAG_DESCRIPTION_POSITION = "DESCRIPTION_POSITION";
        private const string TAG_CONDITIONS = "CONDITIONS";
        private const string TAG_REFERENCE = "REFERENCE";
        private const string TAG_ID = "ID";
        private const string TAG_VALUE = "VALUE";
        private const string TAG_VALUES = "VALUES";
        private const string TAG_TYPE = "TYPE";
        private const string TAG_DESCRIPTION = "DESCRIPTION";
        private const string UP = "UP";
        private const string DOWN = "DOWN";
        private const string LEFT = "LEFT";
        private const string RIGHT = "RIGHT";
        private const string ONE = "1";
        private const string ZERO = "0";
        private const string MINUS_ONE = "-1";

        private const string DESCRIPTION_PROPERTY = "Description";
        private const string VALUE_PROPERTY = "Value";

        /// <summary>
        /// The image is wrapped in _viewBox so it scales to the space the dock panel leaves.
        /// </summary>
        private Image _image;
        public ICModel Model { get; private set; }
        /// <summary>
        /// This public field is separate from _conditions; it is not filled or read in this class.
        /// </summary>
        public List<Condition> Conditions;
        private string _typeDescription;
        private string _descriptionPosition = LEFT;
        private List<Condition> _conditions;
        /// <summary>
        /// Maps each VALUE id to its current value. It starts as the node text and is overwritten
        /// on Update for switch values.
        /// </summary>
        private Dictionary<string, string> _values;
        private string _imgbasepath = "";
        private Label _description;
        /// <summary>
        /// Stays true until the first condition matches, so the label is shown once, at the first
        /// successful evaluation.
        /// </summary>
        private bool _firstUpdate;
        private Viewbox _viewBox;

        public int X { get; private set; }
        public int Y { get; private set; } 
        /// <summary>
        /// Kept so SetText can re-resolve a fixed description after a language change.
        /// </summary>
        private string _descrKey = string.Empty;

        public ImageComponent()
        {
            InitializeComponent();
            Model = new ICModel();
            DataContext = Model;
            _conditions = new List<Condition>();
            _values = new Dictionary<string, string>();
            X = 0;
            Y = 0;
            _image = new Image();
            _firstUpdate = true;
            _viewBox = new Viewbox();
        }

        /// <summary>
        /// Any exception during parsing is logged and ends construction early, leaving a partly
        /// built control. The shared ImageUtils managers and logger are set first, for all
        /// instances.
        /// </summary>
        public ImageComponent( XmlNode component, string imgbasepath, TxtResourceManager callerResourceManager, TxtResourceManager valuesMonitorResourceManager, bool singleImage, Logger logger)
            : this()
        {
            try
            {
                ImageUtils.ValuesMonitorResourceManager = valuesMonitorResourceManager;
                ImageUtils.Master = callerResourceManager;
                ImageUtils.MyLogger = logger;
                
                if (component == null)
                {
                    ImageUtils.MyLogger.Log("[ImageComponent] ImageComponent Missing from XML, skipping construction.");
                    return;
                }
                
                ImageUtils.MyLogger.Log("[ImageComponent] Starting construction of an ImageComponent."); 
                _imgbasepath = imgbasepath;
                XmlNode node = component;
          
                // COLUMN and ROW become the control's grid coordinates; non-numeric text throws
                // and ends construction.
                X = Convert.ToInt32(node.Attributes[TAG_COLUMN].InnerText);
                Y = Convert.ToInt32(node.Attributes[TAG_ROW].InnerText);

                _typeDescription = node.Attributes[TAG_TYPE_DESCRIPTION].InnerText;
                _descriptionPosition = node.Attributes[TAG_DESCRIPTION_POSITION].InnerText;

                node = component.SelectSingleNode(TAG_CONDITIONS);
              
                if(node != null)
                {
		            // Each child of CONDITIONS is one condition. Its REFERENCE child gives the
		            // image file, and every other child adds a required value keyed by its ID
		            // attribute. A repeated ID within one condition throws from Dictionary.Add.
		            foreach (XmlNode condition in node.ChildNodes)
                    {
                        Condition mycondition = new Condition();
                        foreach (XmlNode par in condition.ChildNodes)
                        {
                            if (par.Name.Equals(TAG_REFERENCE))
                            {
                                mycondition.Reference = par.InnerText;
                            }
                            else
                            {
                                mycondition.GetCondition.Add(par.Attributes[TAG_ID].InnerText, par.InnerText);
                            }
                        }
                        _conditions.Add(mycondition);
                    }
                }
                // Values may sit inside a VALUES container or appear as bare VALUE children.
                // Comment nodes are skipped only in the container form.
                XmlNode values = component.SelectSingleNode(TAG_VALUES);
                if(values != null)
                {
                    XmlNodeList res = values.ChildNodes;
                    foreach (XmlNode value in res)
                    { 
                        if (value.NodeType != XmlNodeType.Comment)
                        {
                            _values.Add(value.Attributes[TAG_ID].InnerText, value.InnerText);
                            // TYPE "1" marks a value tied to a live parameter. Its node text is
                            // the table key to watch, stored in IdNeeded under the value's ID.
                            // Other values keep their XML text and never change.
                            if(value.Attributes[TAG_TYPE].InnerText.Equals(ONE)) //swich value
                            {
                                Model.IdNeeded.Add(value.Attributes[TAG_ID].Value, value.InnerText);
                            }
                        }
                    }
                }
                else
                {
                    foreach (XmlNode value in component.SelectNodes(TAG_VALUE))
                    {
                        _values.Add(value.Attributes[TAG_ID].InnerText, value.InnerText);
			            if(value.Attributes[TAG_TYPE].InnerText.Equals(ONE)) //swich value
			            {
				            Model.IdNeeded.Add(value.Attributes[TAG_ID].Value, value.InnerText);
			            }
                    }
                }
	        
                // TYPE_DESCRIPTION "-1" means no label is created at all. "1" takes the
                // description from the parameter named by the first VALUE node. Otherwise a
                // DESCRIPTION node with TYPE "0" is a resource key resolved now, and any other
                // TYPE names a parameter to watch.
                if (!_typeDescription.Equals(MINUS_ONE))
	            {
		            node = component.SelectSingleNode(TAG_DESCRIPTION);
                    if (_typeDescription.Equals(ONE))
                    {
                        Model.IdNeeded.Add(TAG_DESCRIPTION, (values ?? component).SelectSingleNode(TAG_VALUE).InnerText);
                    }
		            else if (node != null) 
                    {
			            if(node.Attributes[TAG_TYPE].InnerText.Equals(ZERO))
			            {
                            _descrKey = node.InnerText;
				            Model.Description = ImageUtils.GetString(_descrKey);
			            }
			            else
			            {
				            Model.IdNeeded.Add(TAG_DESCRIPTION, component.SelectSingleNode(TAG_DESCRIPTION).InnerText);
			            }
                    }
		            // The label is docked by DESCRIPTION_POSITION, with unknown text falling back
		            // to the left. It stays hidden until a condition first matches.
		            _description = new Label();
		            switch(_descriptionPosition)
		            {
		            case LEFT:
			            DockPanel.SetDock( _description, Dock.Left );
			            _description.VerticalAlignment = VerticalAlignment.Center;
			            break;
		            case RIGHT:
			            DockPanel.SetDock( _description, Dock.Right );
			            _description.VerticalAlignment = VerticalAlignment.Center;
			            break;
		            case UP:
			            DockPanel.SetDock( _description, Dock.Top );
			            break;
		            case DOWN:
			            DockPanel.SetDock( _description, Dock.Bottom );
			            break;
		            default:
			            DockPanel.SetDock( _description, Dock.Left );
			            break;
		            }
		            Binding label_binding = new Binding(DESCRIPTION_PROPERTY);
		            _description.SetBinding(ContentProperty, label_binding);
		            _description.Foreground = Brushes.Black;
		            _description.HorizontalContentAlignment = HorizontalAlignment.Center;
		            _description.VerticalContentAlignment = VerticalAlignment.Center;
		            _description.Visibility = Visibility.Hidden;
                    // The label is added before the Viewbox, so it takes its docked side first and
                    // the image gets the remaining space.
                    dockPanel.Children.Add(_description);
	            }

	            Binding binding = new Binding(VALUE_PROPERTY);
	            _image.SetBinding(Image.SourceProperty, binding);
                _viewBox.Child = _image;
                dockPanel.Children.Add(_viewBox);

                ImageUtils.MyLogger.Log("[IMAGECOMPONENT] Completed construction of an ImageComponent.");
            }
            catch (Exception ex)
            {
                if (ImageUtils.MyLogger != null)
                {
                    ImageUtils.MyLogger.LogException("[IMAGECOMPONENT] ImageComponent exception thrown in the constructor: ", ex);
                }
            }
            
        }

        /// <summary>
        /// A condition matches only if every required id has an equal string in _values. For
        /// example, it requires {A:"1", B:"0"} and the values are A="1", B="0". Then Model.Value
        /// becomes _imgbasepath combined with its Reference. Earlier conditions win because of the
        /// break. If none match, the previous image stays.
        /// </summary>
        public void EvaluateConditions()
        {
            bool mismatch;
            foreach (Condition c in _conditions)
            {
                mismatch = false;
                foreach (KeyValuePair<string, string> ID in c.GetCondition)
                {
                    // An id required by a condition but absent from _values throws
                    // KeyNotFoundException here.
                    if (!_values[ID.Key].Equals(ID.Value))
                    {
                        mismatch = true;
                    }
                }
                if (!mismatch) 
                {
                    Model.Value = Path.Combine(_imgbasepath,c.Reference);
                    if (_firstUpdate)
                    {
                        _firstUpdate = false;
	    	            if (_description != null) {
		                    // The label change is marshalled through the Dispatcher because Update
		                    // may run off the UI thread.
		                    Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, new Action(MakeDescriptionVisible));
                        }
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// Only parameter ids listed in IdNeeded and present in the table are read. The description
        /// entry updates Model.Description. Other entries store OriginalValue, else Value, else "".
        /// Conditions are re-evaluated even if copying threw partway.
        /// </summary>
        public void Update(Hashtable table)
        {
            try
            {
                foreach (KeyValuePair<string, string> ID in Model.IdNeeded)
                {
                    if (table.ContainsKey(ID.Value))
                    {
                        if (ID.Key.Equals(TAG_DESCRIPTION) && (((Parameter)(table[ID.Value])).Value != null))
                        {
                            Model.Description = ((Parameter)(table[ID.Value])).Value.ToString();
                        }
                        else
                        {
                            _values[ID.Key] = ((Parameter)(table[ID.Value])).OriginalValue != null ? ((Parameter)(table[ID.Value])).OriginalValue.ToString() : (((Parameter)(table[ID.Value])).Value != null ? ((Parameter)(table[ID.Value])).Value.ToString() : "");
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                ImageUtils.MyLogger.LogException("[IMAGE_COMPONENT] ImageComponent Exception while updating: ", exc);
            }
            EvaluateConditions();
        }

        private void MakeDescriptionVisible()
        {
            _description.Visibility = Visibility.Visible;
        }

        public void ChangeLanguage(TxtResourceManager MasterResourceManager, TxtResourceManager ValuesMonitorResManager)
        {
            ImageUtils.Master = MasterResourceManager;
            ImageUtils.ValuesMonitorResourceManager = ValuesMonitorResManager;
            SetText();
        }


        /// <summary>
        /// An empty description is left alone. Otherwise the text is re-read from the stored
        /// resource key with the new managers.
        /// </summary>
        private void SetText()
        {
            if(Model.Description != string.Empty) 
            {
                Model.Description = ImageUtils.GetString(_descrKey);
            }
        }
    }

    /// <summary>
    /// One image choice: a Reference path plus a map from value id to the exact string that id must
    /// hold.
    /// </summary>
    public class Condition
    {
        private Dictionary<string, string> _condition;
        private string _reference;
        
        public Condition()
        {
            _condition = new Dictionary<string, string>();
            _reference = "";
        }
       
        public Dictionary<string, string> GetCondition 
        {
            get { return _condition; }
        }
        
        /// <summary>
        /// Throws KeyNotFoundException if the key is not among the required ids.
        /// </summary>
        public string GetValue(string key)
        {
            return _condition[key];
        }
        public string Reference 
        {
            get { return _reference; }
            set { _reference = value; }
        }
    }
}
