/*
 * Stand-in for the automation product's runtime library (WinAutomation.Shared.Runtime), which the
 * job runner is built against and which cannot be had here. It holds only the members that the
 * runner (004 Program and Form1) and the stand-in job use.
 */
using System.Collections.Generic;
using System.Xml.Linq;

namespace WinAutomation.Shared.Runtime
{
    public static class CompiledJob
    {
        public static string RawDate1;
        public static List<string> CommandLineArguments = new List<string>();
        public static int ExitCode;
    }

    public enum RunStatus { Succeeded, Failed }

    public class RunResult
    {
        public RunStatus RunStatus;
        public string FailedAction;
        public string ErrorMessage;
    }

    public class SettingsForRunningJob { }

    public class SettingsGroup { }

    public delegate void JobCompletedEventHandler(RunResult runResult);
    public delegate void RequestSettingsEventHandler(SettingsForRunningJob eventArgs, SettingsGroup settingsGroup);
    public delegate void DisplayNotificationEventHandler(string message);

    public class SerializedVariablesCollection
    {
        private readonly XElement xml;

        // The named variables as <Variables Encrypt=".."><Variable Name="..">value</Variable>...</Variables>.
        public SerializedVariablesCollection(Dictionary<string, string> variables, string[] persistentNames, bool encrypt)
        {
            xml = new XElement("Variables", new XAttribute("Encrypt", encrypt));
            foreach (string name in persistentNames)
                xml.Add(new XElement("Variable", new XAttribute("Name", name), variables[name]));
        }

        public string CollectionInXml
        {
            get { return xml.ToString(); }
        }
    }
}
