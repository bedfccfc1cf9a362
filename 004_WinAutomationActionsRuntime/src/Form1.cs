/*
 * Hosts the job's run. The constructor stores the arguments and hooks Load. On load, the job is
 * created, the arguments are published through the static CompiledJob, handlers are attached,
 * persistent variables are restored, and the job is executed. The form then closes, which ends
 * Application.Run. The completion handler sets the process exit code, reports failures on standard
 * error, and saves persistent variables as XML.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using WinAutomation.Shared.Runtime;
using System.IO;
using System.Reflection;

namespace WinAutomation.Actions.Runtime
{
    public class Form1 : Form
    {
        private MyJob myJob;
        private string[] _CommandLineArguments;
        public Form1(string[] args)
        {
            CompiledJob.RawDate1 = @"UCTxjY(+Et.gXoNF[j7L";
            this._CommandLineArguments = args;
            this.Load += new System.EventHandler(this.Form1_Load);
        }

        private void Job_JobCompleted(RunResult runResult)
        {
            // Copied here so the process returns the job's code once the message loop ends.
            Environment.ExitCode = CompiledJob.ExitCode;

            if (runResult.RunStatus == RunStatus.Failed)
            {
                Console.Error.Write("Error in action " + runResult.FailedAction + ": " + runResult.ErrorMessage);
            }

            // When the job has no persistent variables, no file is written and any existing one
            // stays as it is.
            if (myJob.PersistentVariableNames.Length > 0)
            {
                // For C:\jobs\myJob.exe this overwrites C:\jobs\myJob.config; EncryptPersistent is
                // passed on to the serializer.
                File.WriteAllText(Path.Combine(Path.GetDirectoryName(Assembly.GetEntryAssembly().Location),
                  Path.GetFileNameWithoutExtension(Assembly.GetEntryAssembly().Location) + ".config"),
                  new SerializedVariablesCollection(myJob.JobVariables, myJob.PersistentVariableNames, myJob.EncryptPersistent).CollectionInXml);
            }
        }

        private void Job_DisplayNotification(string message)
        {
            Console.Out.WriteLine(message);
        }

        private void Job_RequestSettings(SettingsForRunningJob eventArgs, SettingsGroup settingsGroup)
        {

        }

        private void Form1_Load(object sender, EventArgs e)
        {
            myJob = new MyJob();
            // Published before Execute so the job can read its arguments from the static list.
            CompiledJob.CommandLineArguments = new List<string>(_CommandLineArguments);

            myJob.JobCompleted += new JobCompletedEventHandler(Job_JobCompleted);
            myJob.RequestSettings += new RequestSettingsEventHandler(Job_RequestSettings);
            myJob.DisplayNotification += new DisplayNotificationEventHandler(Job_DisplayNotification);

            // Restored before Execute so the job starts with previously saved values.
            myJob.LoadPersistentVariablesForCompiledJobs();
            myJob.Execute();
            // Closing as soon as Execute returns ends the application and Main.
            this.Close();
        }
    }
}
