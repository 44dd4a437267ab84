using System;
using System.Collections.Generic;
using System.Data;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Media.Animation;

using CalraVia.Data.Backoffice.Database;
using Telerik.Windows.Controls;
using CalraVia.Data.Backoffice.Wizard;

namespace CalraVia.Data.Backoffice.DBManager_WPF
{
    /// <summary>
    /// Interaction logic for DeviceList.xaml
    /// </summary>
    public partial class DeviceList : Page
    {
        private BackgroundWorker worker = new BackgroundWorker();

        private MagratheaDBDataSetTableAdapters.DeviceTableAdapter deviceTa = new MagratheaDBDataSetTableAdapters.DeviceTableAdapter();
        private MagratheaDBDataSetTableAdapters.CatalogTableAdapter catalogTa = new MagratheaDBDataSetTableAdapters.CatalogTableAdapter();
        private MagratheaDBDataSetTableAdapters.DeviceFirmwareTableAdapter deviceFirmwareTa = new MagratheaDBDataSetTableAdapters.DeviceFirmwareTableAdapter();
        private MagratheaDBDataSetTableAdapters.FirmwarePackageTableAdapter firmwarePackageTa = new MagratheaDBDataSetTableAdapters.FirmwarePackageTableAdapter();
        private MagratheaDBDataSetTableAdapters.PackageTableAdapter packageTa = new MagratheaDBDataSetTableAdapters.PackageTableAdapter();
        private MagratheaDBDataSetTableAdapters.LanguagePackageTableAdapter languagePackageTa = new MagratheaDBDataSetTableAdapters.LanguagePackageTableAdapter();
        private MagratheaDBDataSetTableAdapters.FileTableAdapter fileTa = new MagratheaDBDataSetTableAdapters.FileTableAdapter();
        private MagratheaDBDataSetTableAdapters.UnicodeSetTableAdapter unicodeSetTa = new MagratheaDBDataSetTableAdapters.UnicodeSetTableAdapter();
        
        public DeviceList()
        {
            InitializeComponent();
            worker.DoWork += new DoWorkEventHandler(WorkerDoWork);
            worker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(WorkerRunWorkerCompleted);
        }

        private void initDB()
        {
            MagratheaDBDataSet dataSet = ((MagratheaDBDataSet)(this.FindResource("magratheaDBDataSet")));
            // Load data into the table Device. You can modify this code as needed.
            deviceTa.ClearBeforeFill = true;
            deviceTa.Fill(dataSet.Device);
            List<Brand> brands = Device.GetBrands();
            List<Estetic> esteticList = Device.GetEstetic();
            foreach (DataRow item in dataSet.Device)
            {
                foreach (Brand brand in brands)
                {
                    Byte brandCode = brand.Code;
                    if (brandCode.ToString() == (string)item[dataSet.Device.BrandCodeColumn.ColumnName].ToString())
                    {
                        item[dataSet.Device.BrandCodeColumn.ColumnName] = brand.Name;
                        break;
                    }
                }

                foreach (Estetic estetic in esteticList)
                {
                    if (estetic.Code.ToString() == (string)item[dataSet.Device.EsteticCodeColumn.ColumnName].ToString())
                    {
                        item[dataSet.Device.EsteticCodeColumn.ColumnName] = estetic.Name;
                        break;
                    }
                }

                item[dataSet.Device.BrandCodeColumn.ColumnName] = item[dataSet.Device.BrandCodeColumn.ColumnName].ToString();
            }

            // Load data into the table Catalog. You can modify this code as needed.
            catalogTa.ClearBeforeFill = true;
            catalogTa.Fill(dataSet.Catalog);
            // Load data into the table DeviceFirmware. You can modify this code as needed.
            deviceFirmwareTa.ClearBeforeFill = true;
            deviceFirmwareTa.FillByDevice(dataSet.DeviceFirmware);

            {
                List<Wizard.Localization> localizations = (CalraVia.Data.Backoffice.Wizard.Firmware.GetLocalizations());
                foreach (DataRow item in dataSet.DeviceFirmware)
                {
                    foreach (Wizard.Localization localization in localizations)
                    {
                        if (localization.Code == item[dataSet.Firmware.LocalizationLevelColumn.ColumnName].ToString())
                        {
                            item["LocalizationLevelDecode"] = localization.Name;
                            break;
                        }
                    }
                }


                // Load data into the table FirmwarePackage. You can modify this code as needed.
                firmwarePackageTa.ClearBeforeFill = true;
                firmwarePackageTa.FillByFirmwareId(dataSet.FirmwarePackage);
                // Load data into the table Package. You can modify this code as needed.
                packageTa.ClearBeforeFill = true;
                packageTa.Fill(dataSet.Package);
                // Load data into the table LanguagePackage. You can modify this code as needed.
                languagePackageTa.ClearBeforeFill = true;
                languagePackageTa.FillByPackageId(dataSet.LanguagePackage);
                // Load data into the table File. You can modify this code as needed.
                fileTa.ClearBeforeFill = true;
                fileTa.Fill(dataSet.File);
                // Load data into the table UnicodeSet. You can modify this code as needed.
                unicodeSetTa.ClearBeforeFill = true;
                unicodeSetTa.FillByUnicodeSet(dataSet.UnicodeSet);

            }
        }

        private void WorkerDoWork(object sender, DoWorkEventArgs e)
        {
            initDB();
        }

        private void DeviceListPage_Loaded(object sender, RoutedEventArgs e)
        {
            initDB();
        }

        private void WorkerRunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
        }
    }
}
