/*
 * Custom installer action run by the setup program. After the base install it widens write access
 * on the install folder, and after the base uninstall it deletes a fixed set of files from that
 * folder. Both actions read the folder from the "targetdir" context parameter and log any
 * exception instead of rethrowing it, so a failure here does not stop setup. The permission change
 * adds an Allow Modify rule for each account whose existing rule is not exactly FullControl.
 * IsAdmin is a separate check of whether the current Windows identity is in the Administrators
 * role.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Security.AccessControl;
using System.Security.Principal;
using System.IO;
using System.Diagnostics;

using System.Configuration.Install;
using System.ComponentModel;


namespace Proxy_Multiply
{
    // The class implements our custom action.
    // Attaches the RunInstaller attribute
    [RunInstaller(true)]
    public class Installer : System.Configuration.Install.Installer
    {
        private IContainer components;

        public Installer()
            : base()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Returns true when the identity of the current process is in the built-in Administrators
        /// role.
        /// </summary>
        public static bool IsAdmin()
        {
            WindowsIdentity identity = WindowsIdentity.GetCurrent();
            WindowsPrincipal principal = new WindowsPrincipal(identity);
            return principal.IsInRole(WindowsBuiltInRole.Administrator);
        }


        // Overrides Install method of the installer base class
        public override void Install(IDictionary stateSaver)
        {
         

            base.Install(stateSaver);

            try { 
                

               string TargetDirectory = Context.Parameters["targetdir"];

               UpdateAccountRights(TargetDirectory);

                
            }
            catch (Exception ex)
            {
                Context.LogMessage(ex.ToString());
            }
        }
        public override void Uninstall(IDictionary savedState)
        {
            base.Uninstall(savedState);

            try
            {
                string TargetDirectory = Context.Parameters["targetdir"];



                if(Directory.Exists(TargetDirectory))
                {
                    // Each file is checked before it is deleted. An exception on one file stops
                    // the remaining deletions and is written to the install log.
                    if (File.Exists(Path.Combine(TargetDirectory, "app.dat")))
                        File.Delete(Path.Combine(TargetDirectory, "app.dat"));

                    if (File.Exists(Path.Combine(TargetDirectory, "libSearchBooster.dll")))
                        File.Delete(Path.Combine(TargetDirectory, "libSearchBooster.dll"));

                    if (File.Exists(Path.Combine(TargetDirectory, "libUrlManager.dll")))
                        File.Delete(Path.Combine(TargetDirectory, "libUrlManager.dll"));

                    if (File.Exists(Path.Combine(TargetDirectory, "PMCheck.exe")))
                        File.Delete(Path.Combine(TargetDirectory, "PMCheck.exe"));



                }
            }
            catch (Exception ex)
            {
                Context.LogMessage(ex.ToString());
            }
        }


        public static void UpdateAccountRights(string folderPath)
        {
            try
            {

                DirectorySecurity dirsec = Directory.GetAccessControl(folderPath);
                DirectoryInfo dirinfo = new DirectoryInfo(folderPath);


                // Includes both explicit and inherited rules, with identities translated to
                // account names.
                AuthorizationRuleCollection accessRules = dirsec.GetAccessRules(true, true, typeof(NTAccount));
                foreach (FileSystemAccessRule accessRule in accessRules)
                {
                    // For example, a Users rule that grants ReadAndExecute gains a separate Allow
                    // Modify rule, while an account that already has FullControl is left alone.
                    // The updated ACL is written after each added rule.
                    if (accessRule.FileSystemRights != FileSystemRights.FullControl)
                    {
                        dirsec.AddAccessRule(new FileSystemAccessRule(accessRule.IdentityReference, FileSystemRights.Modify, AccessControlType.Allow));
                        dirinfo.SetAccessControl(dirsec);
                    }

                }


            }
            catch (Exception Ex)
            {
                // Errors go to the Windows event log under this source name rather than the
                // install log, and they are not rethrown.
                System.Diagnostics.EventLog.WriteEntry("Proxy Multiply Installer", Ex.ToString());
            }
        }


        /// <summary>
        /// Releases the container created in InitializeComponent when the object is disposed
        /// explicitly.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new Container();
        }
        
      
    }
}
