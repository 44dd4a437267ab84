using System;
using EntitySpaces.Interfaces;
using CalraVia.Core.Exceptions;

namespace CalraVia.Data.DMController
{
    /// <summary>
    /// Object representing a database connection configuration.
    /// It's principally used by the DBController but can be used
    /// as well when some database operation must be performed out of the DBController.
    /// </summary>
    public class DBConfig
    {
        //! database name to use
        private string _dbName;
        //! connection string (see EntitySpaces :esConfigSettings)
        private string _connectionStr;
        //! provider (see EntitySpaces :esConfigSettings)
        private string _provider;
        //! provider class name(see EntitySpaces :esConfigSettings)
        private string _providerClass;
        //! sql access type (see EntitySpaces :esSqlAccessType)
        private esSqlAccessType _sqlAccessType;
        //! provider metadata key (see EntitySpaces :esProviderMetadataKeys)
        private string _providerMetadataKey;
        //! database version
        private string _databaseVersion;

        /// <summary>
        /// Database name (read only property).
        /// </summary>
        public string DbName
        {
            get { return _dbName; }
        }

        /// <summary>
        /// Connection string (read only property)
        /// (see EntitySpaces :esConfigSettings)
        /// </summary>
        public string ConnectionStr
        {
            get { return _connectionStr; }
        }

        /// <summary>
        /// Provider (read only property)
        /// (see EntitySpaces :esConfigSettings)
        /// </summary>
        public string Provider
        {
            get { return _provider; }
        }

        /// <summary>
        /// ProviderClass (read only property)
        /// (see EntitySpaces :esConfigSettings)
        /// </summary>
        public string ProviderClass
        {
            get { return _providerClass; }
        }

        /// <summary>
        /// Sql access type (read only property)
        /// (see EntitySpaces :esSqlAccessType)
        /// </summary>
        public esSqlAccessType SqlAccessType
        {
            get { return _sqlAccessType; }
        }

        /// <summary>
        /// Provider metadata key (read only property)
        /// (see EntitySpaces :esProviderMetadataKeys)
        /// </summary>
        public string ProviderMetadataKey
        {
            get { return _providerMetadataKey; }
        }

        /// <summary>
        /// Database version (read only property)
        /// </summary>
        public string DatabaseVersion
        {
            get { return _databaseVersion; }
        }

        /// <summary>
        /// Constructor. All parameters are read only and can only be set here.
        /// </summary>
        /// <param name="dbName">Database name</param>
        /// <param name="connectionStr">Connection string (see EntitySpaces :esConfigSettings)</param>
        /// <param name="provider">Data provider used (see EntitySpaces :esConfigSettings)</param>
        /// <param name="providerClass">Class name of the data provider (see EntitySpaces :esConfigSettings)</param>
        /// <param name="sqlAccessType">>Sql access type (see EntitySpaces :esSqlAccessType)</param>
        /// <param name="providerMetadataKey">Provider metadata key (see EntitySpaces :esProviderMetadataKeys)</param>
        /// <param name="databaseVersion">Version of the database</param>
        public DBConfig(string dbName, 
                        string connectionStr,
                        string provider,
                        string providerClass,
                        esSqlAccessType sqlAccessType,
                        string providerMetadataKey,
                        string databaseVersion)
        {
            if( string.IsNullOrEmpty( dbName ) )
                throw new BTException(string.Empty, "dbName is mandatory");

            if (string.IsNullOrEmpty(connectionStr))
                throw new BTException(string.Empty, "connectionStr is mandatory");

            if (string.IsNullOrEmpty(provider))
                throw new BTException(string.Empty, "provider is mandatory");

            if (string.IsNullOrEmpty(providerClass))
                throw new BTException(string.Empty, "providerClass is mandatory");

            if (string.IsNullOrEmpty(providerMetadataKey))
                throw new BTException(string.Empty, "providerMetadataKey is mandatory");

            if (string.IsNullOrEmpty(databaseVersion))
                throw new BTException(string.Empty, "databaseVersion is mandatory");

            _dbName = dbName;
            _connectionStr = connectionStr;
            _provider = provider;
            _providerClass = providerClass;
            _sqlAccessType = sqlAccessType;
            _providerMetadataKey = providerMetadataKey;
            _databaseVersion = databaseVersion;
        }
    }
}
