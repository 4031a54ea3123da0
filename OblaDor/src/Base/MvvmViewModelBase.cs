using System;
using System.ComponentModel;
using System.Linq.Expressions;
using OblaDor.Interfaces;

namespace OblaDor.Base
{
    /// <summary>
    /// Base of the view models: property change notification, the mediator, and Load/UnLoad.
    /// </summary>
    public abstract class MvvmViewModelBase : INotifyPropertyChanged
    {
        protected MvvmViewModelBase(IMediator mediator)
        {
            Mediator = mediator;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public IMediator Mediator { get; private set; }

        /// <summary>
        /// Raises PropertyChanged for the property named by the expression, e.g. () => Name.
        /// </summary>
        protected void RaisePropertyChanged<T>(Expression<Func<T>> property)
        {
            var member = property.Body as MemberExpression;
            if (member == null)
                throw new ArgumentException("The expression must name a property.", "property");
            RaisePropertyChanged(member.Member.Name);
        }

        protected void RaisePropertyChanged(string propertyName)
        {
            var handler = PropertyChanged;
            if (handler != null)
                handler(this, new PropertyChangedEventArgs(propertyName));
        }

        public abstract void Load();

        public abstract void UnLoad();
    }
}
