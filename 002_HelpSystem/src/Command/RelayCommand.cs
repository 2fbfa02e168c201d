/*
 * Wraps a pair of delegates as a WPF ICommand. Execute passes the command parameter to the stored
 * action, and CanExecute asks the stored predicate. Notices to query again come from
 * CommandManager, not from this class.
 */
using System;
using System.Windows.Input;

namespace HelpSystem.Command
{
    public class RelayCommand : ICommand
    {
        readonly Action<object> m_Execute;
        readonly Predicate<object> m_CanExecute;

        /// <summary>
        /// The canExecute predicate may be left out. Both delegates are stored exactly as they are
        /// given.
        /// </summary>
        public RelayCommand(Action<object> execute, Predicate<object> canExecute = null)
        {
            m_Execute = execute;
            m_CanExecute = canExecute;
        }

        //WPF's CommandManager asks again whenever input may have changed the answer
        public event EventHandler CanExecuteChanged
        {
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        public bool CanExecute(object parameter)
        {
            // With no predicate, the command counts as enabled for every parameter.
            return m_CanExecute == null || m_CanExecute(parameter);
        }

        public void Execute(object parameter)
        {
            m_Execute(parameter);
        }
    }
}
