/*
 * Shows a modal dialog that lists hardware items read from a device-description XML file, filtered
 * by the current user level, and hands the picked item's capabilities back to the caller. Init
 * must run first: it localizes the labels, stores the file path and user, calls
 * LoadDeviceDescription to fill lcListItemCatalogue, and binds that list to radGridCat. The user
 * button swaps the user level through a ChangeUser dialog and reloads the same file into the same
 * list. Confirm copies Upgrade, Monitoring and ID_HWs from the selected row into public properties
 * and closes with DialogResult true, which tells the caller it can read them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Xml;
using System.IO;
using CalraVia.GUI.CommonComponents.WPFCustomComponents;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using Telerik.Windows.Controls;


namespace CalraVia.GUIDirector
{
    /// <summary>
    /// start-node: Nobody
    /// 	start-node: Info_HW
    /// 		node-params: ID_HW(atr) USER( php: \d, \d; xml: \d, \d)
    /// 		asap: General_Info
    /// 			start-node: Gen_Info
    ///					asap: Name_HW(node-params: RESX_BT(atr) RESX_LG)
    /// 			start-node: Powersupply (0-supply. 1-no supply)
    /// 				asap: ValP (0-100)
    /// 				asap: ValQ (0-100)
    /// 			asap: functionsmanaged
    /// 				asap: upgrade(node-params: USER( php: \d, \d; xml: \d, \d) )
    /// 				asap: monitoring(node-params: USER( php: \d, \d; xml: \d, \d) )
    /// </summary>
    public partial class DeviceCatalogue : BTWindow
    {
        #region ==================Variables

        /// <summary>
        /// Grid rows. There is one list for the window's lifetime, and each LoadDeviceDescription
        /// call clears and refills it in place, so the grid and this field always refer to the same
        /// list.
        /// </summary>
        List<cItemCatalogue> lcListItemCatalogue = new List<cItemCatalogue>();
        /// <summary>
        /// Path remembered by Init so that cmdUser_Click can reload the same file after a user
        /// change.
        /// </summary>
        string lcDeviceDescriptionFile = "";
        #endregion

        #region ==================Proprieties
        /// <summary>
        /// User level used for filtering. It is set from Init's argument and replaced when the
        /// ChangeUser dialog is confirmed; GetUserName has names for values 0 to 3.
        /// </summary>
        public int NewUser { get; set; }

        /// <summary>
        /// This and the two properties below are outputs, filled only by cmdConfirm_Click just
        /// before DialogResult becomes true.
        /// </summary>
        public bool Upgrade { get; set; }

        public bool Monitoring { get; set; }

        /// <summary>
        /// Holds the selected row's own list reference, not a copy, so a change made through either
        /// object is seen by both.
        /// </summary>
        public List<int> ID_HWs { get; set; }
        #endregion

        #region ==================Constructor
        /// <summary>
        /// Contructor.
        /// </summary>
        public DeviceCatalogue()
        {
            InitializeComponent();
        }
        #endregion

        #region ==================Public Methods
        /// <summary>
        /// Method used for initializing.
        /// </summary>
        public bool Init(string DeviceDescriptionFile, int CurUser)
        {
            // Any exception in localization, loading or grid setup makes Init return false. A
            // missing or unparsable file does not: LoadDeviceDescription returns false, the grid
            // is left without an ItemsSource, and Init still returns true.
            try
            {
                //*******************************************************
                base.Owner = GlobalProperties.MainForm;
                this.Header = Localize.GetString("DeviceCatalogue.Title");

                txtConfirm.Text = Localize.GetString("DeviceCatalogue.Confirm");
                txtCancel.Text = Localize.GetString("DeviceCatalogue.Cancel");
                txtUser.Text = Localize.GetString("DeviceCatalogue.User");

                lcDeviceDescriptionFile = DeviceDescriptionFile;
                NewUser = CurUser;

                txtCurrentUser.Text = Localize.GetString("DeviceCatalogue.CurrentUser") + GetUserName(NewUser);

                bool lRet = LoadDeviceDescription(DeviceDescriptionFile, CurUser);
                if (lRet == true)
                {
                    // Only one of the two name columns is shown. The choice uses the same brand
                    // test that LoadDeviceDescription uses for group keys, and ToUpper makes the
                    // comparison case-insensitive.
                    if (AppAttributes.Brand.ToUpper() == "CALBERIX")
                    {
                        colRESX_LG.IsVisible = true;
                        colRESX_BT.IsVisible = false;
                    }
                    else
                    {
                        colRESX_LG.IsVisible = false;
                        colRESX_BT.IsVisible = true;
                    }

                    radGridCat.ItemsSource = lcListItemCatalogue;
                }

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Maps user levels 0 to 3 to localized names. Any other value gives an empty string, so
        /// the label then shows only its prefix.
        /// </summary>
        private string GetUserName(int User)
        {
            switch (User)
            {
                case 0:
                    return Localize.GetString("ChangeUser.General");
                case 1:
                    return Localize.GetString("ChangeUser.CustomerSession");
                case 2:
                    return Localize.GetString("ChangeUser.PrivateSession");
                case 3:
                    return Localize.GetString("ChangeUser.FactorySession");
                default:
                    break;
            }

            return "";
        }

        /// <summary>
        /// Method used for cleanup.
        /// </summary>
        public bool CleanUp()
        {

            // Holds nothing to release and always reports success.
            return true;
        }
        #endregion

        #region ==================Private Methods

        /// <summary>
        /// Walks NOBODY, then INFO_HW, then GEN_INFO elements by exact, case-sensitive name,
        /// building one cItemCatalogue per INFO_HW; unknown elements and attributes are skipped.
        /// Returns false if the file is missing or anything throws, for example int.Parse on a
        /// non-numeric attribute. In that case the list may be left empty or partly filled, because
        /// it was cleared first.
        /// </summary>
        private bool LoadDeviceDescription(string FileXML, int CurUser)
        {
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                // With no resolver, external DTDs and entities referenced by the file are not
                // fetched.
                xmlDoc.XmlResolver = null;
                // The list is cleared before the existence check, so a reload against a missing
                // file also empties the grid's list.
                this.lcListItemCatalogue.Clear();

                if (File.Exists(FileXML) == true)
                {
                    xmlDoc.Load(FileXML);

                    foreach (XmlNode Nobody in xmlDoc.ChildNodes)
                    {
                        switch (Nobody.Name)
                        {
                            case "NOBODY":
                                foreach (XmlNode Info_HW in Nobody.ChildNodes)
                                {
                                    switch (Info_HW.Name)
                                    {
                                        case "INFO_HW":
                                            cItemCatalogue myItemCatalogue = new cItemCatalogue();
                                            myItemCatalogue.ID_HWs = new List<int>();

                                            foreach (XmlAttribute Attrib in Info_HW.Attributes)
                                            {
                                                switch (Attrib.Name)
                                                {
                                                    case "ID_HW":
                                                        int xID_HW = 0;
                                                        // A non-numeric value throws FormatException here,
                                                        // which aborts the whole load.
                                                        xID_HW = int.Parse(Attrib.Value);

                                                        if (AppAttributes.Brand.ToUpper() == "CALBERIX")
                                                        {
                                                            // The group key uses the ID with its low 12 bits
                                                            // dropped. For example, ID 12290 (3 × 4096 + 2)
                                                            // shifted right by 12 gives 3, so the key is
                                                            // Catalogue.group3, or Catalogue.groupLG3 under the
                                                            // other brand.
                                                            myItemCatalogue.GroupDescri = Localize.GetString("Catalogue.groupLG" + (xID_HW >> 12).ToString());
                                                        }
                                                        else
                                                        {
                                                            myItemCatalogue.GroupDescri = Localize.GetString("Catalogue.group" + (xID_HW >> 12).ToString());
                                                        }
                                                        myItemCatalogue.ID_HWs.Add(xID_HW);

                                                        break;
                                                }
                                            }

                                            foreach (XmlNode NodeChild in Info_HW.ChildNodes)
                                            {
                                                switch (NodeChild.Name)
                                                {
                                                    case "GEN_INFO":
                                                        foreach (XmlNode NodeGEN_INFO in NodeChild.ChildNodes)
                                                        {
                                                            switch (NodeGEN_INFO.Name)
                                                            {
                                                                case "NAME_HW":
                                                                    foreach (XmlAttribute Attrib in NodeGEN_INFO.Attributes)
                                                                    {
                                                                        switch (Attrib.Name)
                                                                        {
                                                                            case "RESX_BT":
                                                                                // The same attribute value serves both as the
                                                                                // numeric RESX id and as the localization key for
                                                                                // the display name.
                                                                                myItemCatalogue.RESX_BT = int.Parse(Attrib.Value);
                                                                                myItemCatalogue.strRESX_BT = Localize.GetString(Attrib.Value);
                                                                                break;
                                                                            case "RESX_LG":
                                                                                myItemCatalogue.RESX_LG = int.Parse(Attrib.Value);
                                                                                myItemCatalogue.strRESX_LG = Localize.GetString(Attrib.Value);
                                                                                break;
                                                                        }
                                                                    }
                                                                    break;

                                                                case "POWER_SUPPLY":
                                                                    // InnerText must parse as an integer;
                                                                    // cmdConfirm_Click shows a warning for any non-zero
                                                                    // value.
                                                                    myItemCatalogue.POWER_SUPPLY = int.Parse(NodeGEN_INFO.InnerText);
                                                                    break;

                                                                case "FUNCTIONSMANAGED":
                                                                    foreach (XmlNode NodeFUNCTIONSMANAGED in NodeGEN_INFO.ChildNodes)
                                                                    {
                                                                        switch (NodeFUNCTIONSMANAGED.Name)
                                                                        {
                                                                            case "UPGRADE":
                                                                                foreach (XmlAttribute Attrib in NodeFUNCTIONSMANAGED.Attributes)
                                                                                {
                                                                                    switch (Attrib.Name)
                                                                                    {
                                                                                        case "USER":
                                                                                            // Upgrade is true only when the USER text contains
                                                                                            // the current user's digits as a substring and the
                                                                                            // element text is exactly 1. With USER "1, 3" and
                                                                                            // text 1, user 3 gives true and user 2 gives false.
                                                                                            // Without a USER attribute the flag stays false.
                                                                                            // Both operands of & are always evaluated.
                                                                                            if(Attrib.Value.Contains(CurUser.ToString()) & NodeFUNCTIONSMANAGED.InnerText == "1") myItemCatalogue.Upgrade = true; else myItemCatalogue.Upgrade = false;
                                                                                            break;
                                                                                    }
                                                                                }
                                                                                break;

                                                                            case "MONITORING":
                                                                                foreach (XmlAttribute Attrib in NodeFUNCTIONSMANAGED.Attributes)
                                                                                {
                                                                                    switch (Attrib.Name)
                                                                                    {
                                                                                        case "USER":
                                                                                            // Same rule as for UPGRADE, applied to the
                                                                                            // Monitoring flag.
                                                                                            if (Attrib.Value.Contains(CurUser.ToString()) & (NodeFUNCTIONSMANAGED.InnerText == "1")) myItemCatalogue.Monitoring = true; else myItemCatalogue.Monitoring = false;
                                                                                            break;
                                                                                    }
                                                                                }
                                                                                break;
                                                                        }
                                                                    }
                                                                    break;
                                                            }
                                                        }
                                                        break;
                                                }

                                            }

                                            // Rows are merged by RESX_BT alone, whatever the
                                            // brand. An item whose NAME_HW has no RESX_BT
                                            // attribute keeps 0 and merges with other such items.
                                            // The query is lazy and is evaluated again by the
                                            // foreach below.
                                            IEnumerable<cItemCatalogue> qry = lcListItemCatalogue.Where(myD => myD.RESX_BT == myItemCatalogue.RESX_BT);
                                            if(qry.Count() > 0)
                                            {
                                                // On a match, the new item's ID_HWs are appended to
                                                // every existing row with that RESX_BT, and the new
                                                // item itself, flags included, is dropped. For
                                                // example, INFO_HW 4097 followed by 4098, both with
                                                // RESX_BT 5, give one row whose ID_HWs are [4097,
                                                // 4098].
                                                foreach (cItemCatalogue myD in qry)
                                                {
                                                    foreach (int ID_HW in myItemCatalogue.ID_HWs)
                                                    {
                                                        myD.ID_HWs.Add(ID_HW);
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                // A first-seen item is kept only if the current user
                                                // may upgrade or monitor it. If it is dropped, a
                                                // later item with the same RESX_BT is judged on its
                                                // own flags.
                                                if ((myItemCatalogue.Monitoring == true) | (myItemCatalogue.Upgrade == true)) this.lcListItemCatalogue.Add(myItemCatalogue);
                                            }

                                            break;
                                    }
                                }
                                break;
                        }
                    }

                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// DialogResult false tells the caller that the output properties were not set.
        /// </summary>
        private void cmdCancel_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
            this.Close();
        }

        private void cmdConfirm_Click(object sender, RoutedEventArgs e)
        {
            // With no selection, a warning is shown and the dialog stays open.
            if (this.radGridCat.SelectedItem == null)
            {
                string description = Localize.GetString("DeviceCatalogue.SelectItem");
                WpfMessageBox.ShowDialog(GlobalProperties.MainForm, AppAttributes.SoftwareFriendlyName.Replace('_', ' '), description, TransparentBTWindowsIcon.Warning, TransparentBTWindowsButton.OK);
                return;
            }

            cItemCatalogue lcItemCatalogue = (cItemCatalogue)this.radGridCat.SelectedItem;
            // Defaults to Yes, so an item with POWER_SUPPLY 0 confirms without asking. Otherwise
            // the user's answer to the power-supply warning decides, and No keeps the dialog open.
            TransparentBTWindowsDialogResult lcRet = TransparentBTWindowsDialogResult.Yes;

            // 0-supply. 1-no supply
            if (lcItemCatalogue.POWER_SUPPLY != 0)
            {
                lcRet = WpfMessageBox.ShowDialog(GlobalProperties.MainForm, AppAttributes.SoftwareFriendlyName.Replace('_', ' '), Localize.GetString("DeviceCatalogue.WarningPowerSupply"), TransparentBTWindowsIcon.Warning, TransparentBTWindowsButton.YesNo);
            }

            if(lcRet == TransparentBTWindowsDialogResult.Yes)
            {
                // The outputs are written before DialogResult is set, so they are ready when the
                // caller's ShowDialog returns.
                this.Upgrade = lcItemCatalogue.Upgrade;
                this.Monitoring = lcItemCatalogue.Monitoring;
                this.ID_HWs = lcItemCatalogue.ID_HWs;

                this.DialogResult = true;
                this.Close();
            }
        }

        /// <summary>
        /// Opens ChangeUser modally, preloaded with the current user and its label, and changes
        /// nothing unless that dialog returns true. If its Init fails, the dialog is never shown.
        /// </summary>
        private void cmdUser_Click(object sender, RoutedEventArgs e)
        {
            ChangeUser myDialog = new ChangeUser();
            bool lRet = myDialog.Init(this.NewUser);
            if(lRet == true)
            {
                ThemeHelper.ApplyTheme(myDialog);
                myDialog.txtCurrentUser.Text = this.txtCurrentUser.Text;
                myDialog.ShowDialog();

                if (myDialog.DialogResult.GetValueOrDefault() == true)
                {
                    this.NewUser = myDialog.NewUser;
                    txtCurrentUser.Text = Localize.GetString("DeviceCatalogue.CurrentUser") + GetUserName(NewUser);

                    // Reloads from the path saved by Init, now filtered for the new user.
                    lRet = LoadDeviceDescription(lcDeviceDescriptionFile, NewUser);
                    if (lRet == true)
                    {
                        // The list is the instance already bound, refilled in place, so Rebind is
                        // what makes the grid show the new rows. If the reload fails, the list has
                        // still been cleared but the grid is not rebound.
                        this.radGridCat.ItemsSource = lcListItemCatalogue;
                        this.radGridCat.Rebind();
                    }
                }

                // CleanUp runs only for a dialog whose Init succeeded.
                myDialog.CleanUp();
                myDialog = null;
            }
        }
        #endregion
    }
}

/// <summary>
/// One grid row: a device name entry with its localized names, power-supply value, group caption,
/// the flags computed for the current user, and every ID_HW merged into it.
/// </summary>
public class cItemCatalogue
{
    public int RESX_BT { get; set; }
    public int RESX_LG { get; set; }
    public int POWER_SUPPLY { get; set; }
    public string strRESX_BT { get; set; }
    public string strRESX_LG { get; set; }
    public string GroupDescri { get; set; }
    public bool Upgrade { get; set; }
    public bool Monitoring { get; set; }
    public List<int> ID_HWs { get; set; }
}
