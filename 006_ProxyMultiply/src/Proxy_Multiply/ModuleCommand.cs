/*
 * Wraps a delegate as an ICommand so it can be stored under a key and run later. One form takes no
 * input and the other takes one argument, and each returns the delegate's result.
 */
using System;

namespace Proxy_Multiply
{
    public class ModuleCommand<OutType> : ModularWinApp.Core.Interfaces.ICommand
    {
        private Func<OutType> _action;
        public ModuleCommand(Func<OutType> action_)
        {
            this._action = action_;
        }
        public OutType Execute()
        {
            // With a null action the command returns default(OutType) instead of throwing, e.g. 0
            // for int or null for a reference type.
            if (_action != null)
                return this._action();
            else
                return default(OutType);
        }
    }

    public class ModuleCommand<InType, OutType> : ModularWinApp.Core.Interfaces.ICommand
    {
        private Func<InType, OutType> _action;
        public ModuleCommand(Func<InType, OutType> action_)
        {
            this._action = action_;
        }
        /// <summary>
        /// A command built with a null action still runs and returns default(OutType).
        /// </summary>
        public OutType Execute(InType params_)
        {
            if (_action != null)
                return this._action(params_);
            else
                return default(OutType);
        }
    }
}
