/*
 * Resolves account names to security identifiers, adds inheritable allow rules to a file or
 * folder's access list, and checks whether the machine-wide and site configuration files exist.
 * The site configuration path is built from the install folder held in Selection, so that folder
 * must be set before WebConfig or CheckWebConfig is used.
 */
using System;
using System.DirectoryServices;
using System.IO;
using System.Security.AccessControl;
using System.Security;
using RenmeVio;
using ZalteRex.DWizard.Helpers;
using System.Security.Principal;

namespace ZalteRex.DWizard
{
    public class AspNetConfig
    {
        public static SecurityIdentifier UserToSid(string Username)
        {
            string[] tokens = Username.Split(new char[] {'\\'});
            if (tokens.Length > 1)
                return UserToSid(tokens[0], tokens[1]);

            return UserToSid("", Username);
        }

        public static SecurityIdentifier UserToSid(string DomainName, string Username)
        {
            NTAccount acct = new NTAccount(DomainName, Username);
            return (SecurityIdentifier)acct.Translate(typeof(SecurityIdentifier));
        }

        public static bool AddAccess(string path, bool recursive)
        {
            FileSystemSecurity sc = null;

            // The path is checked as a file first; anything else, including a missing path, is
            // treated as a directory.
            if (File.Exists(path))
            {
                sc = new FileSecurity(path, AccessControlSections.Access);
            }
            else
            {
                sc = new DirectorySecurity(path, AccessControlSections.Access);
            }

            // InheritOnly makes both entries apply to child files and folders only, not to the
            // path itself.
            FileSystemAccessRule fsarASPNET = new FileSystemAccessRule(EnvironmentHelper.ASPNETSID, FileSystemRights.FullControl, InheritanceFlags.ObjectInherit | InheritanceFlags.ContainerInherit, PropagationFlags.InheritOnly, AccessControlType.Allow);
            SecurityIdentifier sidAuthenticatedUsers = new System.Security.Principal.SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, null);
            FileSystemAccessRule fsarAuthenticatedUsers = new FileSystemAccessRule(sidAuthenticatedUsers, FileSystemRights.ReadAndExecute, InheritanceFlags.ObjectInherit | InheritanceFlags.ContainerInherit, PropagationFlags.InheritOnly, AccessControlType.Allow);
 
            // SetAccessRule replaces any existing allow rules for the same identity rather than
            // adding to them.
            sc.SetAccessRule(fsarASPNET);
            sc.SetAccessRule(fsarAuthenticatedUsers);

            if (File.Exists(path))
            {
                File.SetAccessControl(path, (FileSecurity)sc);
            }
            else
            {
                Directory.SetAccessControl(path, (DirectorySecurity)sc);
            }
            // Reaching this line means both rules were written; failures surface as exceptions,
            // not as false.
            return true;
        }

        public static string WebConfig
        {
            get
            {
                // For an install folder of C:\Sites\App this yields C:\Sites\App\web.config.
                return Selection.InstallDir + "\\web.config";
            }
        }

        public static bool CheckMachineConfig()
        {
            return File.Exists(EnvironmentHelper.MachineConfig);
        }

        public static bool CheckWebConfig()
        {
            return File.Exists(WebConfig);
        }
    }
}
