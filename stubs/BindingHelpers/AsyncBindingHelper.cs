// Stand-in for the outside BindingHelpers library that 001_ETOOption's IVDialog and DVDIDialog call:
// AsyncBindingHelper.GetBinding binds a control property to a source property whose PropertyChanged
// may be raised on a worker thread; the change reaches the control on the control's own thread.
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace BindingHelpers
{
    public class AsyncBindingHelper : INotifyPropertyChanged
    {
        private readonly Control control;
        private readonly INotifyPropertyChanged source;
        private readonly string member;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>The same change as PropertyChanged; Mono's Binding listens for this one.</summary>
        public event EventHandler ValueChanged;

        private AsyncBindingHelper(Control control, INotifyPropertyChanged source, string member)
        {
            this.control = control;
            this.source = source;
            this.member = member;
            source.PropertyChanged += SourceChanged;
        }

        /// <summary>Binding of control.propertyName to source.dataMember through a thread-safe relay.</summary>
        public static Binding GetBinding(Control control, string propertyName, INotifyPropertyChanged source, string dataMember)
        {
            return new Binding(propertyName, new AsyncBindingHelper(control, source, dataMember), "Value");
        }

        /// <summary>The source member's value.</summary>
        public object Value
        {
            get { return TypeDescriptor.GetProperties(source)[member].GetValue(source); }
            set { TypeDescriptor.GetProperties(source)[member].SetValue(source, value); }
        }

        private void SourceChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName != member)
                return;
            if (control.InvokeRequired)
                control.BeginInvoke(new MethodInvoker(() => SourceChanged(sender, e)));
            else
            {
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Value"));
                ValueChanged?.Invoke(this, EventArgs.Empty);
            }
        }
    }
}
