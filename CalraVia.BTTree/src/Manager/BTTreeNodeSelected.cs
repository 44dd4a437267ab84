/*
 * Callback signature pairing a publisher id with the WinForms tree view event arguments.
 */
namespace CalraVia.BTTree.Manager
{
    using System.Windows.Forms;

    public delegate void BTTreeNodeSelected(int idPublisher, TreeViewEventArgs e);
}
