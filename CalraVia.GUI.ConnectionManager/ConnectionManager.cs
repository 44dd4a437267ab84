using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace CalraVia.GUI.ConnectionManager
{
    /// <summary>
    /// The main window's gateway connection widget: address, port and password of the VC3 gateway and a button that
    /// asks to connect (operation "connect" with the values name, kind, address, port, password) or to disconnect.
    /// The host says when the link is up or down.
    /// </summary>
    public class ConnectionManager : UserControl
    {
        readonly TextBox _address = new TextBox { Width = 110 };
        readonly TextBox _port = new TextBox { Width = 50 };
        readonly PasswordBox _password = new PasswordBox { Width = 80 };
        readonly Button _connect = new Button { Margin = new Thickness(4, 0, 0, 0) };

        public event VC3CoreExecuteRequiredEventHandler VC3CoreExecuteRequired;

        public ConnectionManager(string language)
        {
            var panel = new StackPanel { Orientation = Orientation.Horizontal };
            panel.Children.Add(_address);
            panel.Children.Add(_port);
            panel.Children.Add(_password);
            panel.Children.Add(_connect);
            Content = panel;
            _connect.Click += (s, e) => Execute();
            ChangeLanguage(language);
        }

        public bool IsConnected { get; private set; }

        public void Lock()
        {
            IsEnabled = false;
        }

        public void Unlock()
        {
            IsEnabled = true;
        }

        public void SetConnectedState()
        {
            IsConnected = true;
            ShowState();
        }

        public void SetDisconnectState()
        {
            IsConnected = false;
            ShowState();
        }

        public void ChangeLanguage(string language)
        {
            ShowState();
        }

        void ShowState()
        {
            _connect.Content = IsConnected ? "Disconnect" : "Connect";
            _address.IsEnabled = _port.IsEnabled = _password.IsEnabled = !IsConnected;
        }

        void Execute()
        {
            if (VC3CoreExecuteRequired == null)
                return;
            if (IsConnected)
                VC3CoreExecuteRequired(this, "disconnect", new List<string>());
            else
                VC3CoreExecuteRequired(this, "connect", new List<string> { "gateway", "ip", _address.Text, _port.Text, _password.Password });
        }
    }
}
