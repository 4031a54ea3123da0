// Stand-in for Prism 4 (Microsoft.Practices.Prism), which NuGet does not serve here: property-change
// notification, delegate commands, IActiveAware, UriQuery, IModule and the logger facade, only the
// members that 002 and 010 call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Linq.Expressions;
using System.Windows.Input;

namespace Microsoft.Practices.Prism
{
    public interface IActiveAware
    {
        bool IsActive { get; set; }
        event EventHandler IsActiveChanged;
    }

    /// <summary>Name/value pairs of a navigation query; ToString gives "?a=1&amp;b=2", or "" when empty.</summary>
    public class UriQuery : IEnumerable<KeyValuePair<string, string>>
    {
        private readonly List<KeyValuePair<string, string>> mobjEntries = new List<KeyValuePair<string, string>>();

        public UriQuery() { }

        public UriQuery(string query)
        {
            foreach (var part in (query ?? "").TrimStart('?').Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var pair = part.Split(new[] { '=' }, 2);
                Add(Uri.UnescapeDataString(pair[0]), pair.Length > 1 ? Uri.UnescapeDataString(pair[1]) : "");
            }
        }

        public void Add(string name, string value) => mobjEntries.Add(new KeyValuePair<string, string>(name, value));

        public string this[string key] => mobjEntries.Where(e => e.Key == key).Select(e => e.Value).FirstOrDefault();

        public IEnumerator<KeyValuePair<string, string>> GetEnumerator() => mobjEntries.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        public override string ToString() =>
            mobjEntries.Count == 0 ? "" : "?" + string.Join("&", mobjEntries.Select(e => Uri.EscapeDataString(e.Key) + "=" + Uri.EscapeDataString(e.Value ?? "")));
    }
}

namespace Microsoft.Practices.Prism.ViewModel
{
    public abstract class NotificationObject : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void RaisePropertyChanged(string propertyName) =>
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        protected void RaisePropertyChanged(params string[] propertyNames)
        {
            foreach (var name in propertyNames) RaisePropertyChanged(name);
        }

        /// <summary>Raises the change of the property that the expression reads, e.g. () => Name.</summary>
        protected void RaisePropertyChanged<T>(Expression<Func<T>> propertyExpression)
        {
            // Any member access passes, fields included, and its name is raised, whereas Prism's
            // NotificationObject throws ArgumentException unless the expression reads an instance
            // property.
            var body = propertyExpression?.Body as MemberExpression ?? throw new ArgumentException("The expression must read a property.", nameof(propertyExpression));
            RaisePropertyChanged(body.Member.Name);
        }
    }
}

namespace Microsoft.Practices.Prism.Commands
{
    public class DelegateCommand<T> : ICommand
    {
        private readonly Action<T> mobjExecute;
        private readonly Func<T, bool> mobjCanExecute;

        public DelegateCommand(Action<T> executeMethod) : this(executeMethod, null) { }

        public DelegateCommand(Action<T> executeMethod, Func<T, bool> canExecuteMethod)
        {
            mobjExecute = executeMethod ?? throw new ArgumentNullException(nameof(executeMethod));
            mobjCanExecute = canExecuteMethod;
        }

        /// <summary>
        /// Handlers are held strongly here, whereas Prism 4's DelegateCommand keeps
        /// CanExecuteChanged subscribers through weak references.
        /// </summary>
        public event EventHandler CanExecuteChanged;

        public bool CanExecute(T parameter) => mobjCanExecute == null || mobjCanExecute(parameter);
        public void Execute(T parameter) => mobjExecute(parameter);
        public void RaiseCanExecuteChanged() => CanExecuteChanged?.Invoke(this, EventArgs.Empty);

        bool ICommand.CanExecute(object parameter) => CanExecute(parameter == null ? default(T) : (T)parameter);
        void ICommand.Execute(object parameter) => Execute(parameter == null ? default(T) : (T)parameter);
    }

    public class DelegateCommand : DelegateCommand<object>
    {
        public DelegateCommand(Action executeMethod) : this(executeMethod, null) { }

        public DelegateCommand(Action executeMethod, Func<bool> canExecuteMethod)
            : base(_ => executeMethod(), canExecuteMethod == null ? (Func<object, bool>)null : _ => canExecuteMethod())
        {
            if (executeMethod == null) throw new ArgumentNullException(nameof(executeMethod));
        }

        public void Execute() => Execute(null);
        public bool CanExecute() => CanExecute(null);
    }
}

namespace Microsoft.Practices.Prism.Modularity
{
    public interface IModule
    {
        void Initialize();
    }
}

namespace Microsoft.Practices.Prism.Logging
{
    public enum Category { Debug, Exception, Info, Warn }

    public enum Priority { None, High, Medium, Low }

    public interface ILoggerFacade
    {
        void Log(string message, Category category, Priority priority);
    }
}
