// Stand-in for Telerik UI for WPF: a form that edits the items of ItemsSource one at a time. The current
// item's properties are shown as fields (AutoGeneratingField lets the page change each); command buttons
// add, edit, delete, commit, cancel and move through the items, as CommandButtonsVisibility says. Edits go
// through the collection view of ItemsSource, so that a DataTable's rows are added and changed as usual.
using System;
using System.Collections;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using Telerik.Windows.Controls.Data.DataForm;
using AddingNewItemEventArgs = Telerik.Windows.Controls.Data.DataForm.AddingNewItemEventArgs;

namespace Telerik.Windows.Controls
{
    public class RadDataForm : HeaderedContentControl
    {
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register("ItemsSource", typeof(IEnumerable),
            typeof(RadDataForm), new PropertyMetadata(null, (d, e) => ((RadDataForm)d).OnItemsSourceChanged()));

        private readonly StackPanel _buttons = new StackPanel { Orientation = Orientation.Horizontal };
        private readonly StackPanel _fields = new StackPanel();
        private CollectionView _view;
        private DataFormCommandButtonsVisibility _commandButtonsVisibility = DataFormCommandButtonsVisibility.All;

        public RadDataForm()
        {
            AutoGenerateFields = true;
            DockPanel panel = new DockPanel();
            DockPanel.SetDock(_buttons, Dock.Top);
            panel.Children.Add(_buttons);
            panel.Children.Add(_fields);
            Content = panel;
            ShowButtons();
        }

        public event EventHandler<AutoGeneratingFieldEventArgs> AutoGeneratingField;
        public event EventHandler<CancelEventArgs> ValidatingItem;
        public event EventHandler<CancelEventArgs> BeginningEdit;
        public event EventHandler<EditEndingEventArgs> EditEnding;
        public event EventHandler<EditEndedEventArgs> EditEnded;
        public event EventHandler<AddingNewItemEventArgs> AddingNewItem;
        public event EventHandler<CancelEventArgs> DeletingItem;
        public event EventHandler<ItemDeletedEventArgs> DeletedItem;
        public event EventHandler CurrentItemChanged;

        public IEnumerable ItemsSource
        {
            get { return (IEnumerable)GetValue(ItemsSourceProperty); }
            set { SetValue(ItemsSourceProperty, value); }
        }

        public bool AutoGenerateFields { get; set; }

        public DataFormCommandButtonsVisibility CommandButtonsVisibility
        {
            get { return _commandButtonsVisibility; }
            set { _commandButtonsVisibility = value; ShowButtons(); }
        }

        public object CurrentItem
        {
            get { return _view == null ? null : _view.CurrentItem; }
        }

        public int CurrentIndex
        {
            get { return _view == null ? -1 : _view.CurrentPosition; }
        }

        private IEditableCollectionView Editable
        {
            get { return _view as IEditableCollectionView; }
        }

        public bool CanMoveCurrentToFirst { get { return _view != null && _view.Count > 0; } }
        public bool CanMoveCurrentToLast { get { return CanMoveCurrentToFirst; } }
        public bool CanMoveCurrentToNext { get { return _view != null && _view.CurrentPosition < _view.Count - 1; } }
        public bool CanMoveCurrentToPrevious { get { return _view != null && _view.CurrentPosition > 0; } }

        public void MoveCurrentToFirst() { if (_view != null) _view.MoveCurrentToFirst(); }
        public void MoveCurrentToLast() { if (_view != null) _view.MoveCurrentToLast(); }
        public void MoveCurrentToNext() { if (CanMoveCurrentToNext) _view.MoveCurrentToNext(); }
        public void MoveCurrentToPrevious() { if (CanMoveCurrentToPrevious) _view.MoveCurrentToPrevious(); }

        /// <summary>Asks the page whether the current item is valid.</summary>
        public bool ValidateItem()
        {
            CancelEventArgs e = new CancelEventArgs();
            if (ValidatingItem != null)
                ValidatingItem(this, e);
            return !e.Cancel;
        }

        public void AddNewItem()
        {
            AddingNewItemEventArgs e = new AddingNewItemEventArgs();
            if (AddingNewItem != null)
                AddingNewItem(this, e);
            if (!e.Cancel && Editable != null)
            {
                Editable.AddNew();
                ShowFields();
            }
        }

        /// <summary>
        /// BeginEdit, CancelEdit and DeleteItem are private in this stub and run only from its own
        /// buttons, while the library's RadDataForm offers them, like AddNewItem and CommitEdit, as
        /// public methods.
        /// </summary>
        private void BeginEdit()
        {
            CancelEventArgs e = new CancelEventArgs();
            if (BeginningEdit != null)
                BeginningEdit(this, e);
            if (!e.Cancel && CurrentItem != null && Editable != null)
            {
                Editable.EditItem(CurrentItem);
                ShowFields();
            }
        }

        public void CommitEdit()
        {
            if (Editable == null || !(Editable.IsAddingNew || Editable.IsEditingItem) || !ValidateItem())
                return;
            if (EndEdit(EditAction.Commit))
            {
                if (Editable.IsAddingNew)
                    Editable.CommitNew();
                else
                    Editable.CommitEdit();
                Ended(EditAction.Commit);
            }
        }

        private void CancelEdit()
        {
            if (Editable == null || !(Editable.IsAddingNew || Editable.IsEditingItem) || !EndEdit(EditAction.Cancel))
                return;
            if (Editable.IsAddingNew)
                Editable.CancelNew();
            else
                Editable.CancelEdit();
            Ended(EditAction.Cancel);
        }

        private void DeleteItem()
        {
            object item = CurrentItem;
            CancelEventArgs e = new CancelEventArgs();
            if (DeletingItem != null)
                DeletingItem(this, e);
            if (e.Cancel || item == null || Editable == null)
                return;
            Editable.Remove(item);
            if (DeletedItem != null)
                DeletedItem(this, new ItemDeletedEventArgs { DeletedItem = item });
        }

        private bool EndEdit(EditAction action)
        {
            EditEndingEventArgs e = new EditEndingEventArgs { EditAction = action };
            if (EditEnding != null)
                EditEnding(this, e);
            return !e.Cancel;
        }

        private void Ended(EditAction action)
        {
            ShowFields();
            if (EditEnded != null)
                EditEnded(this, new EditEndedEventArgs { EditAction = action });
        }

        private void OnItemsSourceChanged()
        {
            if (_view != null)
                _view.CurrentChanged -= View_CurrentChanged;
            _view = ItemsSource == null ? null : CollectionViewSource.GetDefaultView(ItemsSource) as CollectionView;
            if (_view != null)
                _view.CurrentChanged += View_CurrentChanged;
            ShowFields();
        }

        private void View_CurrentChanged(object sender, EventArgs e)
        {
            ShowFields();
            if (CurrentItemChanged != null)
                CurrentItemChanged(this, EventArgs.Empty);
        }

        /// <summary>One field a property of the current item; they take input only while it is edited.</summary>
        private void ShowFields()
        {
            _fields.Children.Clear();
            object item = CurrentItem;
            _fields.IsEnabled = Editable != null && (Editable.IsAddingNew || Editable.IsEditingItem);
            if (item == null || !AutoGenerateFields)
                return;
            foreach (PropertyDescriptor property in TypeDescriptor.GetProperties(item))
            {
                AutoGeneratingFieldEventArgs e = new AutoGeneratingFieldEventArgs
                {
                    PropertyName = property.Name,
                    DataField = new DataFormDataField { Label = property.Name, DataMemberBinding = new Binding(property.Name) { Mode = BindingMode.TwoWay } }
                };
                if (AutoGeneratingField != null)
                    AutoGeneratingField(this, e);
                e.DataField.DataContext = item;
                e.DataField.Build();
                _fields.Children.Add(e.DataField);
            }
        }

        /// <summary>
        /// The stub builds its command buttons in code as plain text buttons and rebuilds them
        /// whenever CommandButtonsVisibility changes, whereas the library's RadDataForm takes its
        /// command buttons from its control template.
        /// </summary>
        private void ShowButtons()
        {
            _buttons.Children.Clear();
            AddButton(DataFormCommandButtonsVisibility.Navigation, "|<", MoveCurrentToFirst);
            AddButton(DataFormCommandButtonsVisibility.Navigation, "<", MoveCurrentToPrevious);
            AddButton(DataFormCommandButtonsVisibility.Navigation, ">", MoveCurrentToNext);
            AddButton(DataFormCommandButtonsVisibility.Navigation, ">|", MoveCurrentToLast);
            AddButton(DataFormCommandButtonsVisibility.Add, "Add", AddNewItem);
            AddButton(DataFormCommandButtonsVisibility.Edit, "Edit", BeginEdit);
            AddButton(DataFormCommandButtonsVisibility.Delete, "Delete", DeleteItem);
            AddButton(DataFormCommandButtonsVisibility.Commit, "OK", CommitEdit);
            AddButton(DataFormCommandButtonsVisibility.Cancel, "Cancel", CancelEdit);
        }

        private void AddButton(DataFormCommandButtonsVisibility flag, string text, Action command)
        {
            if ((_commandButtonsVisibility & flag) == 0)
                return;
            RadButton button = new RadButton { Content = text, Margin = new Thickness(2) };
            button.Click += (sender, e) => command();
            _buttons.Children.Add(button);
        }
    }
}
