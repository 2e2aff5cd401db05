using System;

namespace IXVEVO.SupportFramework.UI.ViewModel
{
    /// <summary>
    /// A command that hands its parameter to an action; always enabled (the untyped DelegateCommand).
    /// </summary>
    public class RelayCommand : DelegateCommand<object>
    {
        public RelayCommand(Action<object> execute)
            : base(execute)
        {
        }
    }
}
