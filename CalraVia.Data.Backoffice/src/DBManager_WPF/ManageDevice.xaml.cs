using System;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls;
using CalraVia.Data.Backoffice.Database;
using CalraVia.Data.Backoffice.Wizard;

namespace CalraVia.Data.Backoffice.DBManager_WPF {
	public partial class ManageDevice : Page {

		private MagratheaDBDataSet_noRel ds_noRelation;
		public event startDeviceWizard startDeviceWizardEvent;

		public ManageDevice() {
			InitializeComponent();
		}

		/// <summary>
		/// Fill devices from database
		/// </summary>
		private void initDB() {
			this.ds_noRelation.FillAllDevice();
		}

		/// <summary>
		/// Page loaded
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void Page_Loaded(object sender, RoutedEventArgs e) {
			ds_noRelation = (MagratheaDBDataSet_noRel)this.FindResource("magratheaDBDataSet_noRel");

			initDB();

			((GridViewComboBoxColumn)this.radGridViewDevices.Columns["BrandCode"]).ItemsSource = Device.GetBrands().ToList();
			((GridViewComboBoxColumn)this.radGridViewDevices.Columns["EsteticCode"]).ItemsSource = Device.GetEstetic().ToList();
		}

		/// <summary>
		/// Disable unselectable items
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void radGridViewDevices_SelectionChanged(object sender, SelectionChangeEventArgs e) {

			if (this.radGridViewDevices.SelectedItems.Count == 1) {
				this.radButtonDelete.IsEnabled = true;
				this.radButtonModify.IsEnabled = true;
			} else {
				this.radButtonDelete.IsEnabled = false;
				this.radButtonModify.IsEnabled = false;
			}
		}

		/// <summary>
		/// Enable radButton save
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void radGridViewDevices_BeginningEdit(object sender, GridViewBeginningEditRoutedEventArgs e) {
			this.radButtonSave.IsEnabled = true;
		}

		/// <summary>
		/// Show wizard for modifying the selected device
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void radButtonModify_Click(object sender, RoutedEventArgs e) {
			if (this.radGridViewDevices.SelectedItems.Count > 1) {
				return;
			}

			if (startDeviceWizardEvent != null) {
				int? idDevice = GetSelDeviceId();
				if (idDevice != null) {
					startDeviceWizardEvent(idDevice.Value, 0);
				}
			}
		}

		/// <summary>
		/// Event wizard new device
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void radButtonNew_Click(object sender, RoutedEventArgs e) {
			if (startDeviceWizardEvent != null) {
				startDeviceWizardEvent(-1, 0);
			}
		}

		/// <summary>
		/// Delete dataset row
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void radButtonDelete_Click(object sender, RoutedEventArgs e) {
			int? idDevice = GetSelDeviceId();
			if (idDevice != null) {
				RadWindow.Confirm("Are you sure you want to delete device\nwith identifier " + idDevice.ToString() + " ?", this.OnConfirmClosed);
			}
		}

		private void OnConfirmClosed(object sender, WindowClosedEventArgs e) {
			if (e.DialogResult == true) {
				int? id = GetSelDeviceId();
				if (id == null) {
					return;
				}

				bool dbResult = ds_noRelation.DeleteDevice(id.Value);
				if (dbResult) {
					RadWindow.Alert("Item correctly deleted from database");
				} else {
					RadWindow.Alert("Unable to delete item from database");
				}
				
				RefreshGrid();
			}
		}

		/// <summary>
		/// Update data to database
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void radButtonSave_Click(object sender, RoutedEventArgs e) {
			this.radGridViewDevices.CommitEdit();

			bool dbResult = false;
			if (ds_noRelation.HasChanges()) {
				dbResult = ds_noRelation.UpdateDb(false);
			}

			if (dbResult) {
				RadWindow.Alert("Data correctly saved to database");
				this.radButtonSave.IsEnabled = false;
			} else {
				RadWindow.Alert("Unable to save data to database");
			}

			RefreshGrid();
		}

		/// <summary>
		/// Get ID of selected row
		/// </summary>
		/// <returns></returns>
		private int? GetSelDeviceId() {
			if (this.radGridViewDevices.SelectedItem != null) {
				return Convert.ToInt32(((DataRowView)this.radGridViewDevices.SelectedItem)["Id"].ToString());
			}

			RadWindow.Alert("No devices selected");
			return null;
		}

		/// <summary>
		/// Refresh data -> database to grid
		/// </summary>
		internal void RefreshGrid() {
			initDB();
		}
	}

}
