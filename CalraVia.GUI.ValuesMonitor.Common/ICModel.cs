using System.Collections.Generic;
using System.ComponentModel;

namespace CalraVia.GUI.ValuesMonitor.Common
{
    /// <summary>
    /// What an image component shows, bound by name: Value (the path of the image) and Description.
    /// IdNeeded maps each value the component takes from live data to the id of its parameter.
    /// </summary>
    public class ICModel : INotifyPropertyChanged
    {
        private string _value;
        private string _description = string.Empty;

        public ICModel()
        {
            IdNeeded = new Dictionary<string, string>();
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public Dictionary<string, string> IdNeeded { get; private set; }

        public string Value
        {
            get { return _value; }
            set { _value = value; OnPropertyChanged("Value"); }
        }

        public string Description
        {
            get { return _description; }
            set { _description = value; OnPropertyChanged("Description"); }
        }

        private void OnPropertyChanged(string name)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }
}
