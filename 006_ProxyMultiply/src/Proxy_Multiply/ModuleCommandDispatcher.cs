/*
 * Maps string keys to commands and runs them by key, returning default(OutType) when the key is
 * not registered.
 */
using System.Collections.Generic;

namespace Proxy_Multiply
{
    public class ModuleCommandDispatcher : ModularWinApp.Core.Interfaces.ICommandDispatcher
    {
        private Dictionary<string, ModularWinApp.Core.Interfaces.ICommand> _commands = new Dictionary<string, ModularWinApp.Core.Interfaces.ICommand>();

        public void Register(string key_, ModularWinApp.Core.Interfaces.ICommand command_)
        {
            // Dictionary.Add throws on a duplicate or null key, so each key can be registered only
            // once.
            _commands.Add(key_, command_);
        }

        public OutType Execute<OutType>(string key_)
        {
            if (CanExecute(key_))
                return ((ModuleCommand<OutType>)_commands[key_]).Execute();
            else
                return default(OutType);
        }

        public OutType Execute<InType, OutType>(string key_, InType params_)
        {
            if (CanExecute(key_))
                return ((ModuleCommand<InType, OutType>)_commands[key_]).Execute(params_);
            else
                return default(OutType);
        }

        public bool CanExecute(string key_)
        {
            // Checks only that the key is present, not the stored command's type; a null key
            // throws ArgumentNullException.
            return _commands.ContainsKey(key_);
        }
    }
}
