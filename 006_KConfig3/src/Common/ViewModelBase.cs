using System;
using System.ComponentModel;
using System.Linq.Expressions;

namespace KMainCommonsAndControls.Common
{
    /// <summary>
    /// Base of the program's view models: raises PropertyChanged for a property named by an
    /// expression, as NotifyPropertyChanged(x => x.IsVisible).
    /// </summary>
    public abstract class ViewModelBase<T> : INotifyPropertyChanged where T : ViewModelBase<T>
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged<TProperty>(Expression<Func<T, TProperty>> property)
        {
            var member = property.Body as MemberExpression ?? (MemberExpression)((UnaryExpression)property.Body).Operand;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(member.Member.Name));
        }
    }
}
