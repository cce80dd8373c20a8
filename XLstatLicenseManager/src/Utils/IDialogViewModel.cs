/*
 * Contracts for dialog view models that request closing, and commands that re-raise
 * CanExecuteChanged.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Input;

namespace Utils
{
    public interface IDialogViewModel
    {
        event EventHandler CloseRequested;
    }

    public interface IRaisableCommand : ICommand
    {
        void RaiseCanExecuteChanged();
    }
}
