/*
 * Contract for wizard pages; it declares only parameterless members, and GetTitle is the only one
 * returning a value.
 */
using System;
using System.Windows;
using System.Windows.Controls;

using Telerik.Windows.Controls;

namespace CalraVia.Data.Backoffice.Wizard
{
    public interface IWizardPage
    {
        void PageAccess();
        String GetTitle();
        void MoveToFirst();
        void ValidateAllItems();
    }
}
