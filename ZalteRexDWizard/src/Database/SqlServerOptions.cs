/*
 * Holds SQL Server connection settings as plain mutable properties and turns them into a
 * connection string, either for integrated login or for an explicit user name and password. Each
 * value goes through the helper QuoteValue before being inserted. BuildSolvetixProviderString
 * calls BuildConnectionString and embeds its result in an XML Storage element.
 */
using System;
using System.Security;

namespace ZalteRex.DWizard.Database
{
    [Serializable]
    public class SqlServerOptions : IDbOptions
    {
        public SqlServerOptions() { }

        private string _Instance = string.Empty;
        private string _Database = string.Empty;
        private string _UserName = string.Empty;
        private string _Password = string.Empty;
        /// <summary>
        /// Chooses which of the two connection string forms BuildConnectionString returns.
        /// </summary>
        private bool _TrustedConnection = false;
        private bool _UseExistingDatabase = false;

        public string Instance
        {
            get
            {
                return _Instance;
            }
            set
            {
                _Instance = value;
            }
        }

        public string Database
        {
            get
            {
                return _Database;
            }
            set
            {
                _Database = value;
            }
        }

        public string UserName
        {
            get
            {
                return _UserName;
            }
            set
            {
                _UserName = value;
            }
        }

        public string Password
        {
            get
            {
                return _Password;
            }
            set
            {
                _Password = value;
            }
        }

        public bool TrustedConnection
        {
            get
            {
                return _TrustedConnection;
            }
            set
            {
                _TrustedConnection = value;
            }
        }

        public bool UseExistingDatabase
        {
            get
            {
                return _UseExistingDatabase;
            }
            set
            {
                _UseExistingDatabase = value;
            }
        }

        public string BuildConnectionString()
        {
            // In trusted mode UserName and Password are ignored and uid and pwd are written empty,
            // so stored credentials never reach this form of the string.
            if (TrustedConnection)
                return string.Format("server={0};Trusted_Connection=true;database={1};uid=;pwd=", Helpers.Database.SqlServerOptions.QuoteValue(Instance), Helpers.Database.SqlServerOptions.QuoteValue(Database));
            return string.Format("server={0};Trusted_Connection=false;database={1};uid={2};pwd={3}", Helpers.Database.SqlServerOptions.QuoteValue(Instance), Helpers.Database.SqlServerOptions.QuoteValue(Database), Helpers.Database.SqlServerOptions.QuoteValue(UserName), Helpers.Database.SqlServerOptions.QuoteValue(Password));
        }

        /// <summary>
        /// The placeholder sits inside a double-quoted XML attribute, so whatever fills it must not
        /// contain a raw quote.
        /// </summary>
        private const string SOLVETIX_PROVIDER_STRING = "<Storage mode=\"SQL\" connectionString=\"{0}\" />";
        public string BuildSolvetixProviderString()
        {
            // SecurityElement.Escape turns <, >, &, " and ' into XML entities, so a connection
            // string value holding a quote or ampersand cannot close the attribute early or break
            // the element.
            return string.Format(SOLVETIX_PROVIDER_STRING, SecurityElement.Escape(BuildConnectionString()));
        }
    }
}
