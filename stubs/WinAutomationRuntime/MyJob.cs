/*
 * Stand-in for the job that the automation product's compiler builds into the runner's exe (MyJob).
 * Its one action adds up the numeric command-line arguments and shows the sum as a notification;
 * an argument that is not a number fails the action. It counts its runs in a persistent variable.
 */
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Xml.Linq;
using WinAutomation.Shared.Runtime;

namespace WinAutomation.Actions.Runtime
{
    public class MyJob
    {
        public event JobCompletedEventHandler JobCompleted;
#pragma warning disable 67 // the stand-in job asks for no settings
        public event RequestSettingsEventHandler RequestSettings;
#pragma warning restore 67
        public event DisplayNotificationEventHandler DisplayNotification;

        public Dictionary<string, string> JobVariables = new Dictionary<string, string> { { "RunCount", "0" } };
        public string[] PersistentVariableNames = { "RunCount" };
        public bool EncryptPersistent = false;

        // Reads back the <exe name>.config that the runner writes beside the exe, when there is one.
        public void LoadPersistentVariablesForCompiledJobs()
        {
            string exe = Assembly.GetEntryAssembly().Location;
            string path = Path.Combine(Path.GetDirectoryName(exe), Path.GetFileNameWithoutExtension(exe) + ".config");
            if (!File.Exists(path))
                return;
            foreach (XElement variable in XElement.Load(path).Elements("Variable"))
                JobVariables[(string)variable.Attribute("Name")] = variable.Value;
        }

        public void Execute()
        {
            RunResult result = new RunResult();
            JobVariables["RunCount"] = (int.Parse(JobVariables["RunCount"]) + 1).ToString();
            decimal sum = 0;
            foreach (string argument in CompiledJob.CommandLineArguments)
            {
                decimal number;
                if (!decimal.TryParse(argument, NumberStyles.Number, CultureInfo.InvariantCulture, out number))
                {
                    result.RunStatus = RunStatus.Failed;
                    result.FailedAction = "Add numbers";
                    result.ErrorMessage = "'" + argument + "' is not a number";
                    CompiledJob.ExitCode = 1;
                    JobCompleted(result);
                    return;
                }
                sum += number;
            }
            DisplayNotification("Sum: " + sum.ToString(CultureInfo.InvariantCulture));
            CompiledJob.ExitCode = 0;
            JobCompleted(result);
        }
    }
}
