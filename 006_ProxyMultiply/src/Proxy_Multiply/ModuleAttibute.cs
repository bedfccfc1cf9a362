/*
 * Exports a class to MEF as an IModule and attaches its module name as export metadata, so
 * importers can read the name from the metadata.
 */
using System;

using System.ComponentModel.Composition;

namespace Proxy_Multiply
{
    [MetadataAttribute]
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false)]
    public class ModuleAttibute : ExportAttribute, ModularWinApp.Core.Interfaces.IModuleAttribute
    {
        public ModuleAttibute(string moduleName_)
            : base(typeof(ModularWinApp.Core.Interfaces.IModule))
        {
            this.ModuleName = moduleName_;
        }
        public string ModuleName
        {
            get;
            // The private setter means the name is fixed once by the constructor argument.
            private set;
        }
    }
}
