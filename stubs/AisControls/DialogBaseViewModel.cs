// Stand-in for the maker's control library (valvivex.AIS.Windows.Controls): the dialog view-model base, in plain C# (no WPF).
using System.Collections.Generic;
using System.ComponentModel;

namespace valvivex.AIS.Windows.Controls.ViewModels
{
    /// <summary>Base dei view model di dialogo: valori tenuti per nome, con notifica di modifica.</summary>
    public abstract class DialogBaseViewModel : INotifyPropertyChanged
    {
        private readonly Dictionary<string, object> values = new Dictionary<string, object>();

        public event PropertyChangedEventHandler PropertyChanged;

        protected T GetValue<T>(string name)
        {
            object value;
            return values.TryGetValue(name, out value) ? (T)value : default(T);
        }

        protected void SetValue<T>(string name, T value)
        {
            object old;
            if (values.TryGetValue(name, out old) && EqualityComparer<T>.Default.Equals((T)old, value))
                return;
            values[name] = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }
}
