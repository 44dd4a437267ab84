 using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using CalraVia.Data.Backoffice.DBManager_WPF;
using Telerik.Windows.Controls;
using CalraVia.Data.Backoffice.Database;
using System.Data;
using System.ComponentModel;
using Telerik.Windows.Controls.Data.DataForm;

namespace CalraVia.Data.Backoffice.Wizard {
	/// <summary>
	/// Interaction logic for Device.xaml
	/// </summary>
	public partial class Device : Page, IWizardPage {
		private BackOfficeWizard _caller;

		/// <summary>
		/// Id change event notification
		/// </summary>
		/// <param name="deviceId"></param>
		/// <param name="updateDevicePage"></param>
		public delegate void DeviceIdChange(int deviceId, bool updateDevicePage);
		/// <summary>
		/// Changes notification.
		/// </summary>
		public event DeviceIdChange DeviceIdChangeEvent;

		/// <summary>
		/// Add static brand text
		/// </summary>
		/// <returns></returns>
		internal static List<Brand> GetBrands() {
			return new List<Brand>() {
				{ new Brand() {Code = 0, Name = "Undefined"}},
				{ new Brand() {Code = 1, Name = "Calravia"}},
				{ new Brand() {Code = 2, Name = "Legrand"}},
				{ new Brand() {Code = 3, Name = "Tegui"}},
				{ new Brand() {Code = 4, Name = "Shidean"}}
			};
		}
		/// <summary>
		/// Add static estetic text
		/// </summary>
		/// <returns></returns>
		internal static List<Estetic> GetEstetic() {
			return new List<Estetic>() {
				{ new Estetic() {Code = 0, Name = "Undefined"}},
				{ new Estetic() {Code = 1, Name = "L/N/NT or Vela"}},
				{ new Estetic() {Code = 2, Name = "Matix or Arteor"}},
				{ new Estetic() {Code = 3, Name = "Axolute or Mosaic"}},
				{ new Estetic() {Code = 4, Name = "Polyx or Celiane"}},
				{ new Estetic() {Code = 5, Name = "Style or Galea"}},
				{ new Estetic() {Code = 6, Name = "Pivot"}},
				{ new Estetic() {Code = 7, Name = "Sfera"}},
				{ new Estetic() {Code = 8, Name = "DIN"}},
				{ new Estetic() {Code = 9, Name = "fnxbxn"}}
			};
		}

		/// <summary>
		/// Class constructor
		/// </summary>
		/// <param name="caller"></param>
		public Device(BackOfficeWizard caller) {
			this._caller = caller;
			this.Resources.Add("magratheaDBDataSet_noRel", caller.Db);
			InitializeComponent();
			InitViews();
		}

		/// <summary>
		/// Init view for filter
		/// </summary>
		private void InitViews() {

			System.Windows.Data.CollectionViewSource deviceViewSource = ((System.Windows.Data.CollectionViewSource)(this.FindResource("deviceViewSource")));
			System.Windows.Data.BindingListCollectionView collectionView1 = ((System.Windows.Data.BindingListCollectionView)System.Windows.Data.CollectionViewSource.GetDefaultView(_caller.Db.Device));

			if (this._caller.DeviceId != BackOfficeWizard.DUMMY_DEVICE) {
				collectionView1.CustomFilter = _caller.Db.Device.IdColumn.ColumnName + " = " + _caller.DeviceId;
			}
		}

		/// <summary>
		/// Get Visible name for new row in detached state
		/// </summary>
		/// <param name="deviceRow"></param>
		/// <returns></returns>
		internal static String GetVisibleName(CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel.DeviceRow deviceRow) {
			return deviceRow.DeviceName.ToString();
		}

		/// <summary>
		/// Generate data field brand/esthetic as combobox
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void deviceDataForm_AutoGeneratingField(object sender, AutoGeneratingFieldEventArgs e) {
			MagratheaDBDataSet_noRel.DeviceRow deviceRow = ((DataRowView)deviceDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.DeviceRow;

			e.DataField.Label = ((string)e.DataField.Label).Replace("DeviceName", "Device name");
			e.DataField.Label = ((string)e.DataField.Label).Replace("ModelObject", "Model object");

			if (this._caller.DeviceId != BackOfficeWizard.DUMMY_DEVICE && e.DataField.Label.ToString() == "Id") {
				e.DataField.IsEnabled = false;
			} else if (_caller.DeviceId == BackOfficeWizard.DUMMY_DEVICE && e.DataField.Label.ToString() == "Id" && deviceRow.RowState == DataRowState.Detached) {
				deviceRow.Id = _caller.Db.GetNextTableId(_caller.Db.Device.TableName);
			} else if (deviceRow.RowState == DataRowState.Detached && e.PropertyName == "DeviceName") {
				deviceRow.DeviceName = string.Empty;
			} else {
				if (e.DataField.Label.ToString() == "Id") {
					e.DataField.IsEnabled = false;
				}
			}

			if (e.PropertyName == "BrandCode") {
				e.DataField = new DataFormComboBoxField()
				{
					DataMemberBinding = new Binding("BrandCode") { Mode = BindingMode.TwoWay }
					, ItemsSource = Device.GetBrands()
					, DisplayMemberPath = "Name"
					, SelectedValuePath = "Code"
				};

				e.DataField.Label = "Brand";
				return;
			}

			if (e.PropertyName == "EsteticCode") {
				e.DataField = new DataFormComboBoxField()
				{
					DataMemberBinding = new Binding("EsteticCode") { Mode = BindingMode.TwoWay }
					,
					ItemsSource = Device.GetEstetic()
					,
					DisplayMemberPath = "Name"
					,
					SelectedValuePath = "Code"
				};

				e.DataField.Label = "Esthetic";
			}
		}

		/// <summary>
		/// Validate rad data form
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void deviceDataForm_ValidatingItem(object sender, CancelEventArgs e) {
			MagratheaDBDataSet_noRel.DeviceRow deviceRow = ((DataRowView)deviceDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.DeviceRow;

			foreach (RadComboBox rcb in BackOfficeWizard.FindVisualChildren<RadComboBox>(this)) {
				if (rcb.Items[rcb.Items.Count - 1].GetType() == typeof(Brand)) {
					if (rcb.SelectedItem == null)
						rcb.SelectedIndex = 0;
					deviceRow.BrandCode = ((byte)rcb.SelectedIndex);
				} else if (rcb.Items[rcb.Items.Count - 1].GetType() == typeof(Estetic)) {
					if (rcb.SelectedItem == null)
						rcb.SelectedIndex = 0;
					deviceRow.EsteticCode = ((byte)rcb.SelectedIndex);
				}
			}

			try {
				if (deviceRow.RowState == DataRowState.Detached) {
					BackOfficeWizard.TryAddNewRow(_caller.Db.Device, deviceRow);
				}

				string result = _caller.Db.ValidateDevice(deviceRow);
				if (!string.IsNullOrEmpty(result)) {
					throw new Exception(result);
				}
			} catch (Exception ex) {
				RadWindow.Alert(ex.Message);
				Log.log.LogException("[Device][deviceDataForm_ValidatingItem]", ex);
				e.Cancel = true;
			}
		}

		/// <summary>
		/// Set command buttons and add a new item when creating a new device
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void deviceDataForm_Loaded(object sender, RoutedEventArgs e) {
			if (_caller.DeviceId == BackOfficeWizard.DUMMY_DEVICE) {
				deviceDataForm.CommandButtonsVisibility = DataFormCommandButtonsVisibility.Edit | DataFormCommandButtonsVisibility.Commit;
				deviceDataForm.AddNewItem();
			} else
				deviceDataForm.CommandButtonsVisibility = DataFormCommandButtonsVisibility.Edit | DataFormCommandButtonsVisibility.Commit | DataFormCommandButtonsVisibility.Cancel;
		}

		/// <summary>
		///Enable or disable items on edit state changed
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void deviceDataForm_EditEnded(object sender, EditEndedEventArgs e) {
			_caller.IsUpdating = false;

			var column = new List<DataFormDataField>(deviceDataForm.ChildrenOfType<DataFormDataField>());
			for (int i = 0; i < column.Count; i++) {
				if (column[i].Label.ToString() == "Id") {
					column[i].IsEnabled = false;
					break;
				}
			}

			if (e.EditAction == EditAction.Cancel) {
				BackOfficeWizard.RefreshRadDataFormInterface(deviceDataForm);
			}
		}

		/// <summary>
		/// Check if any changes happened to the row state with id
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void deviceDataForm_EditEnding(object sender, EditEndingEventArgs e) {
			if (e.EditAction == EditAction.Commit && _caller.DeviceId == BackOfficeWizard.DUMMY_DEVICE) {
				MagratheaDBDataSet_noRel.DeviceRow deviceRow = ((DataRowView)deviceDataForm.CurrentItem).Row as MagratheaDBDataSet_noRel.DeviceRow;
				RaiseIdChangeEvent(deviceRow.Id, false);
			}
		}

		/// <summary>
		/// Raise a change event with new id
		/// </summary>
		/// <param name="id"></param>
		internal void RaiseIdChangeEvent(int id, bool updateDeviceFirmwarePage) {
			DeviceIdChangeEvent(id, updateDeviceFirmwarePage);
		}

		/// <summary>
		/// Status updating = true
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void deviceDataForm_AddingNewItem(object sender, Telerik.Windows.Controls.Data.DataForm.AddingNewItemEventArgs e) {
			_caller.IsUpdating = true;
		}

		/// <summary>
		/// Set true status updating
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void deviceDataForm_BeginningEdit(object sender, CancelEventArgs e) {
			_caller.IsUpdating = true;
		}

		#region IWizardPage Members
		/// <summary>
		/// Page ready access
		/// </summary>
		public void PageAccess() {
		}

		/// <summary>
		/// Page text
		/// </summary>
		/// <returns></returns>
		public string GetTitle() {
			return "Device";
		}

		/// <summary>
		/// Move data form to first
		/// </summary>
		public void MoveToFirst() {
			BackOfficeWizard.MoveRadDataFormToFirst(deviceDataForm);
		}

		/// <summary>
		/// Validation
		/// </summary>
		public void ValidateAllItems() {
			BackOfficeWizard.ValidateAllItems(deviceDataForm);
		}
		#endregion
	}

	public class Brand {
		public byte Code { get; set; }
		public string Name { get; set; }
	}

	public class Estetic {
		public byte Code { get; set; }
		public string Name { get; set; }
	}
}
