using System.DirectoryServices;
using System;
using System.Linq;

namespace Brinofen.Common.Security
{
    /// <summary>
    /// Useful for directory access and manipulation
    /// </summary>
    public class DirectoryUtility
    {
        /// <summary>
        /// Creates a username that will not cause problems with Active Directory or report portal
        /// </summary>
        /// <param name="username">The username base</param>
        /// <returns>A valid username</returns>
        public static string CreateValidName(string username)
        {
            return username
                .Where(c => "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ".IndexOf(c) >= 0)
                .Aggregate(string.Empty, (current, c) => current + c);
        }

        /// <summary>
        /// Creates a user with the specified details
        /// </summary>
        /// <param name="username">The username</param>
        /// <param name="password">The password</param>
        /// <param name="description">The description</param>
        public static void CreateUser(string username, string password, string description)
        {
            CreateUser(Environment.MachineName, username, password, description);
        }

        /// <summary>
        /// Creates a user with the specified details
        /// </summary>
        /// <param name="machineOrDomainName">The machine name to add the user to</param>
        /// <param name="username">The username</param>
        /// <param name="password">The password</param>
        /// <param name="description">The description</param>
        /// <param name="isDomain">Indicates if the machineName is a domain name</param>
        public static void CreateUser(string machineOrDomainName, string username, string password, string description, bool isDomain = false)
        {
            var machine = GetDirectoryEntry(machineOrDomainName, isDomain);
            DirectoryEntry userDirectoryEntry = machine.Children.Add(username, @"user");
            userDirectoryEntry.Invoke(@"SetPassword", new object[] { password });
            userDirectoryEntry.Invoke(@"Put", new object[] { @"Description", description });
            userDirectoryEntry.CommitChanges();
        }

        /// <summary>
        /// Creates a group with the specified details
        /// </summary>
        /// <param name="groupName">The group name</param>
        /// <param name="description">The description</param>
        public static void CreateGroup(string groupName, string description)
        {
            CreateGroup(Environment.MachineName, groupName, description, false);
        }

        /// <summary>
        /// Creates a group with the specified details
        /// </summary>
        /// <param name="machineOrDomainName">The machine name to create the group on</param>
        /// <param name="groupName">The group name</param>
        /// <param name="description">The description</param>
        /// <param name="isDomain">Indicates if the machineName is a domain name</param>
        public static void CreateGroup(string machineOrDomainName, string groupName, string description, bool isDomain = false)
        {
            var machine = GetDirectoryEntry(machineOrDomainName, isDomain);
            try
            {
                machine.Children.Find(groupName, @"group");
            }
            catch (Exception)
            {
                DirectoryEntry grpDirectoryEntry = machine.Children.Add(groupName, @"group");
                grpDirectoryEntry.Invoke(@"Put", new object[] { @"Description", description });
                grpDirectoryEntry.CommitChanges();
            }
        }

        /// <summary>
        /// Changes the password for a user
        /// </summary>
        /// <param name="username">The username</param>
        /// <param name="password">The new password</param>
        public static void ChangePassword(string username, string password)
        {
            ChangePassword(Environment.MachineName, username, password, false);
        }

        /// <summary>
        /// Changes the password for a user
        /// </summary>
        /// <param name="machineOrDomainName">The machine name to change the password on</param>
        /// <param name="username">The username</param>
        /// <param name="password">The new password</param>
        /// <param name="isDomain">Indicates if the machineName is a domain name</param>
        public static void ChangePassword(string machineOrDomainName, string username, string password, bool isDomain = false)
        {
            var machine = GetDirectoryEntry(machineOrDomainName, isDomain);
            var user = machine.Children.Find(username, @"user");
            user.Invoke(@"SetPassword", new object[] { password });
            user.CommitChanges();
        }

        /// <summary>
        /// Changes the description for a user
        /// </summary>
        /// <param name="username">The username</param>
        /// <param name="description">The description</param>
        public static void ChangeDescription(string username, string description)
        {
            ChangeDescription(Environment.MachineName, username, description, false);
        }

        /// <summary>
        /// Changes the description for a user
        /// </summary>
        /// <param name="machineOrDomainName">The machine name to change the description on</param>
        /// <param name="username">The username</param>
        /// <param name="description">The description</param>
        /// <param name="isDomain">Indicates if the machineName is a domain name</param>
        public static void ChangeDescription(string machineOrDomainName, string username, string description, bool isDomain = false)
        {
            var machine = GetDirectoryEntry(machineOrDomainName, isDomain);
            var user = machine.Children.Find(username, @"user");
            user.Invoke(@"Put", new object[] { @"Description", description });
            user.CommitChanges();
        }

        /// <summary>
        /// Adds a user to a group
        /// </summary>
        /// <param name="username">The username</param>
        /// <param name="groupName">The group name</param>
        public static void AddUserToGroup(string username, string groupName)
        {
            AddUserToGroup(Environment.MachineName, username, groupName, false);
        }

        /// <summary>
        /// Adds a user to a group
        /// </summary>
        /// <param name="machineOrDomainName">The machine name to add the user to the group on</param>
        /// <param name="username">The username</param>
        /// <param name="groupName">The group name</param>
        /// <param name="isDomain">Indicates if the machineName is a domain name</param>
        public static void AddUserToGroup(string machineOrDomainName, string username, string groupName, bool isDomain = false)
        {
            var machine = GetDirectoryEntry(machineOrDomainName, isDomain);
            var user = machine.Children.Find(username, @"user");
            machine.Children.Find(groupName, @"group").Invoke(@"Add", new object[] { user.Path });
        }

        /// <summary>
        /// Finds the user
        /// </summary>
        /// <param name="username">The username</param>
        /// <returns>True if the user exists</returns>
        public static bool FindUser(string username)
        {
            return FindUser(Environment.MachineName, username, false);
        }

        /// <summary>
        /// Finds the user
        /// </summary>
        /// <param name="machineOrDomainName">The machine name to look the user up on</param>
        /// <param name="username">The username</param>
        /// <param name="isDomain">Indicates if the machineName is a domain name</param>
        /// <returns>True if the user exists</returns>
        public static bool FindUser(string machineOrDomainName, string username, bool isDomain = false)
        {
            var machine = GetDirectoryEntry(machineOrDomainName, isDomain);
            DirectoryEntry user = null;
            try
            {
                user = machine.Children.Find(username, @"user");
            }
            catch (System.Runtime.InteropServices.COMException)
            {                
            }
            return user != null;
        }

        private static DirectoryEntry GetDirectoryEntry(string machineOrDomainName, bool isDomain)
        {
            return new DirectoryEntry(string.Format("WinNT://{0},{1}", machineOrDomainName, isDomain ? "domain" : "computer"));
        }
    }
}
