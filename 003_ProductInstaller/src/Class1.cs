/*
 * Custom actions for an installer run by the .NET installer framework. Install reads the "target"
 * and "appdata" parameters from the install context, repairs an app-data network path that lost
 * one leading backslash, and stores both paths in the saved state. Commit builds a fixed folder
 * path under the common application data folder and, if that folder exists, grants the built-in
 * Users group Modify rights that its files and subfolders inherit. Rollback and Uninstall just
 * call the base class. A static helper rewrites a security descriptor's access list into canonical
 * order.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration.Install;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Windows.Forms;

namespace ProductInstaller
{
    public class PlaceholderClass
    {
        public PlaceholderClass()
        {

        }
    }

    /// <summary>
    /// RunInstaller(true) lets installer tools find and run this class during setup.
    /// </summary>
    [RunInstaller(true)]
    public class Installer1 : Installer
    {
        private IContainer components;
        string instPath = string.Empty; 
        public Installer1()
        {
            InitializeComponent();
        }

        public override void Install(System.Collections.IDictionary stateSaver)
        {
            try
            {
                string TargetDir;
                // A key that was not passed to the installer yields null here.
                TargetDir = Context.Parameters["target"];
                string AppDir;
                AppDir = Context.Parameters["appdata"];

                // A null AppDir throws inside this try and is swallowed, so the value is stored as
                // received.
                try
                {
                    // Example: "\srv\data" has root "\", so it becomes "\\srv\data".
                    // "\\srv\share\x" has root "\\srv\share", so it stays unchanged.
                    if (AppDir.StartsWith("\\"))
                    {
                        //try detect network path
                        if (Path.IsPathRooted(AppDir) && Path.GetPathRoot(AppDir) == "\\")
                        {
                            AppDir = "\\" + AppDir;
                        }
                    }
                }
                catch { }

                // Add throws if a key already exists in the saved state. The outer catch turns
                // that into an InstallException.
                stateSaver.Add("ProgramFiles", TargetDir);
                stateSaver.Add("ProgramData", AppDir);
            }
            catch (Exception e)
            {
                throw new InstallException(e.Message);
            }
            finally
            {
                // Because this sits in finally, the base Install runs even when the exception
                // above is thrown.
                base.Install(stateSaver);
            }
        }
        public override void Commit(System.Collections.IDictionary savedState)
        {
            try
            {
                // The path is built from the common application data folder plus two fixed
                // subfolder names.
                instPath = string.Format("{0}\\{1}\\{2}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", "Dockit SharePoint Manager");

                if (System.IO.Directory.Exists(instPath))
                {
                    // AddDirectorySecurity catches its own errors and shows them in a message box,
                    // so a failure to set permissions does not stop Commit.
                    AddDirectorySecurity(instPath);
                }
            }
            catch (Exception e)
            {
                throw new InstallException(e.Message);
            }
            finally
            {
                base.Commit(savedState);
            }
        }
        public override void Rollback(System.Collections.IDictionary savedState)
        {
            base.Rollback(savedState);
        }

        public override void Uninstall(System.Collections.IDictionary savedState)
        {
            base.Uninstall(savedState);
        }

        public void AddDirectorySecurity(string folderPath)
        {
            try
            {

                DirectoryInfo dInfo = new DirectoryInfo(folderPath);
                DirectorySecurity dSecurity = dInfo.GetAccessControl();
                // InheritOnly means the folder's own entry does not apply the rule. Only files and
                // subfolders inherit the Modify right.
                dSecurity.AddAccessRule(new FileSystemAccessRule(new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null), FileSystemRights.Modify, InheritanceFlags.ObjectInherit | InheritanceFlags.ContainerInherit, PropagationFlags.InheritOnly, AccessControlType.Allow));
                dInfo.SetAccessControl(dSecurity);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        private static void ReorderAcl(NativeObjectSecurity objectSecurity)
        {
            if (objectSecurity == null) { throw new ArgumentNullException("objectSecurity"); }
            // A list already in canonical order is left untouched.
            if (objectSecurity.AreAccessRulesCanonical) { return; }
            RawSecurityDescriptor rawSD = new RawSecurityDescriptor(objectSecurity.GetSecurityDescriptorSddlForm(AccessControlSections.Access));
            List<CommonAce> allowAces = new List<CommonAce>();
            List<CommonAce> deniedAces = new List<CommonAce>();
            List<CommonAce> inheritedAces = new List<CommonAce>();
            List<CommonAce> allowedObjectAces = new List<CommonAce>();
            List<CommonAce> deniedObjectAces = new List<CommonAce>();
            foreach (CommonAce ace in rawSD.DiscretionaryAcl)
            {
                // Inherited entries go last and keep their original relative order.
                if ((ace.AceFlags & AceFlags.Inherited) == AceFlags.Inherited)
                { inheritedAces.Add(ace); continue; }
                switch (ace.AceType)
                {
                    case AceType.AccessAllowed:
                        allowAces.Add(ace);
                        break;
                    case AceType.AccessDenied:
                        deniedAces.Add(ace);
                        break;
                    case AceType.AccessAllowedObject:
                        allowedObjectAces.Add(ace);
                        break;
                    case AceType.AccessDeniedObject:
                        deniedObjectAces.Add(ace);
                        break;
                }
            }
            // The new list is written in this order: explicit deny, deny-object, allow,
            // allow-object, then inherited.
            int aceIndex = 0;
            RawAcl newDacl = new RawAcl(rawSD.DiscretionaryAcl.Revision, rawSD.DiscretionaryAcl.Count);
            deniedAces.ForEach(x => { newDacl.InsertAce(aceIndex++, x); });
            deniedObjectAces.ForEach(x => { newDacl.InsertAce(aceIndex++, x); });
            allowAces.ForEach(x => { newDacl.InsertAce(aceIndex++, x); });
            allowedObjectAces.ForEach(x => { newDacl.InsertAce(aceIndex++, x); });
            inheritedAces.ForEach(x => { newDacl.InsertAce(aceIndex++, x); });
            // An entry type not matched by the switch is not copied. The counts then differ, and
            // the method returns without changing anything.
            if (aceIndex != rawSD.DiscretionaryAcl.Count) { return; }
            rawSD.DiscretionaryAcl = newDacl;
            objectSecurity.SetSecurityDescriptorSddlForm(rawSD.GetSddlForm(AccessControlSections.Access), AccessControlSections.Access);
        }

        /// <summary>
        /// Dispose releases the container created in InitializeComponent before disposing the base
        /// installer.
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
