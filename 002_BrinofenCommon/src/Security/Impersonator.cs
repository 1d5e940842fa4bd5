using System;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Principal;

namespace Brinofen.Common.Security
{
    /// <summary>
    /// Dummy class that allows simple bypass of impersonation when used with using (for testing purposes)
    /// </summary>
    public class NonImpersonator : IImpersonator
    {
        public bool Successful { get { return true; } }

        public void Dispose()
        {
        }
    }

    /// <summary>
    /// Common helper methods for managing integration on the report portal
    /// </summary>
    public class ReportPortalIntegration
    {
        private readonly string _entityGroup;
        private readonly long _entityId;
        private readonly string _domain;

        /// <summary>
        /// Initialises the report portal integration for a entity
        /// </summary>
        /// <param name="reportPortalNtGroup">The report portal group to access</param>
        /// <param name="entityID">The ID for the entity</param>
        /// <param name="domain">The specific domain to use for the account</param>
        public ReportPortalIntegration(string reportPortalNtGroup, long entityID, string domain = "")
        {
            _entityGroup = reportPortalNtGroup;
            _entityId = entityID;
            _domain = domain;
        }

        /// <summary>
        /// The Report Portal NT Group name
        /// </summary>
        public string EntityGroupName
        {
            get { return _entityGroup; }
        }

        /// <summary>
        /// The account name
        /// </summary>
        public string EntityAccountName
        {
            get { return EntityGroupName + @"_" + _entityId; }
        }

        /// <summary>
        /// The encrypted password
        /// </summary>
        public string EntityAccountPassword
        {
            get
            {
                var enc = new RENVATEC.Utilities.Encoder().Encrypt(EntityAccountName);

                if (enc == null || enc.Length < 20)
                    return string.Empty;

                //  password must be 20 characters or less
                return enc.Substring(0, 20);
            }
        }

        /// <summary>
        /// The domain to integrate with
        /// </summary>
        public string Domain { get { return _domain; } }

        /// <summary>
        /// Creates the entity account on the report portal
        /// </summary>
        public void CreateEntityAccount()
        {
            CreateEntityAccount(string.Empty);
        }

        /// <summary>
        /// Creates the entity account on the report portal
        /// </summary>
        /// <param name="description">The description</param>
        public void CreateEntityAccount(string description)
        {
            //  create the account
            string groupName = EntityGroupName;
            string accountName = EntityAccountName;
            string password = EntityAccountPassword;

            if (DirectoryUtility.FindUser(accountName))
            {
                //  will likely fail due to privileges
                DirectoryUtility.ChangePassword(accountName, password);
                DirectoryUtility.ChangeDescription(accountName, description);
            }
            else
            {
                DirectoryUtility.CreateUser(accountName, password, description);
                DirectoryUtility.AddUserToGroup(accountName, groupName);
            }
        }

        /// <summary>
        /// Creates the entity account on the report portal
        /// </summary>
        /// <param name="machineOrDomainName">The machine name to add the account to</param>
        /// <param name="description">The description</param>
        public void CreateEntityAccountRemote(string machineOrDomainName, string description)
        {
            bool isDomain = !string.IsNullOrEmpty(Domain);

            //  create the account
            string groupName = EntityGroupName;
            string accountName = EntityAccountName;
            string password = EntityAccountPassword;

            if (DirectoryUtility.FindUser(machineOrDomainName, accountName, isDomain))
            {
                //  will likely fail due to privileges
                DirectoryUtility.ChangePassword(machineOrDomainName, accountName, password, isDomain);
                DirectoryUtility.ChangeDescription(machineOrDomainName, accountName, description, isDomain);
            }
            else
            {
                DirectoryUtility.CreateUser(machineOrDomainName, accountName, password, description, isDomain);
                DirectoryUtility.AddUserToGroup(machineOrDomainName, accountName, groupName, isDomain);
            }
        }
    }

    /// <summary>
    /// Allows runtime impersonation for a Windows Authentication user. Use in a using block to automatically discontinue impersonation
    /// after exiting the using
    /// </summary>
    /// <example>
    /// using(Impersonator impersonator = new Impersonator("impersonate", "domain", "impersonatedPassword"))
    /// {
    ///     /... do something within a different users context
    /// }
    /// </example>
    public class Impersonator : IImpersonator
    {
        [DllImport("advapi32.dll")]
        public static extern int LogonUserA(string lpszUserName,
            string lpszDomain,
            string lpszPassword,
            int dwLogonType,
            int dwLogonProvider,
            ref IntPtr phToken);

        [DllImport("advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DuplicateToken(IntPtr hToken,
            int impersonationLevel,
            ref IntPtr hNewToken);

        [DllImport("advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern bool RevertToSelf();

        [DllImport("kernel32.dll", CharSet = CharSet.Auto)]
        public static extern bool CloseHandle(IntPtr handle);

        private const int LOGON32_LOGON_INTERACTIVE = 2;
        private const int LOGON32_PROVIDER_DEFAULT = 0;

        private WindowsImpersonationContext _impersonationContext;
        private WindowsIdentity _originalId;

        public bool Successful { get { return _impersonationContext != null; } }

        /// <summary>
        /// Initialises the impersonator - identity is assumed for the lifetime of the impersonator
        /// </summary>
        /// <param name="userName">The username to imperosnate</param>
        /// <param name="domain">The domain of the user</param>
        /// <param name="password">The password of the user</param>
        public Impersonator(string userName, string domain, string password)
        {
            WindowsIdentity tempWindowsIdentity;

            IntPtr tokenHandle = IntPtr.Zero;
            IntPtr dupeTokenHandle = IntPtr.Zero;

            _originalId = WindowsIdentity.GetCurrent();

            if (RevertToSelf())
            {
                if (LogonUserA(userName, domain, password, LOGON32_LOGON_INTERACTIVE,
                    LOGON32_PROVIDER_DEFAULT, ref tokenHandle) != 0)
                {
                    if (DuplicateToken(tokenHandle, 2, ref dupeTokenHandle) != 0)
                    {
                        tempWindowsIdentity = new WindowsIdentity(dupeTokenHandle);
                        _impersonationContext = tempWindowsIdentity.Impersonate();
                    }
                }
            }

            // A failed logon puts the thread back on the identity it had before RevertToSelf.
            if (_impersonationContext == null)
                _originalId.Impersonate();

            if (tokenHandle != IntPtr.Zero)
                CloseHandle(tokenHandle);

            if (dupeTokenHandle != IntPtr.Zero)
                CloseHandle(dupeTokenHandle);
        }

        /// <summary>
        /// Reverts back to the creating identity
        /// </summary>
        public void Dispose()
        {
            if (_impersonationContext != null)
            {
                _impersonationContext.Undo();
                _originalId.Impersonate();
            }
        }
    }
}
