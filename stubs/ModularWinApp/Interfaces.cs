// Stands in for the outside plug-in contract library ModularWinApp.Core.Interfaces, which the
// Proxy_Multiply host and its module DLLs share (only the members their code calls).
namespace ModularWinApp.Core.Interfaces
{
    public interface IModule
    {
        ICommandDispatcher Commands { get; }
    }

    public interface IModuleAttribute
    {
        string ModuleName { get; }
    }

    public interface ICommand
    {
    }

    public interface ICommandDispatcher
    {
        void Register(string key_, ICommand command_);
        OutType Execute<OutType>(string key_);
        OutType Execute<InType, OutType>(string key_, InType params_);
        bool CanExecute(string key_);
    }
}
