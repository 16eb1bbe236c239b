/*
 * Builds the server's identity and runtime options from the application's ServerSettings
 * configuration extension, filling gaps from the application settings, entry assembly attributes
 * and the executable file. The constructor works in a fixed order: it first derives fallback
 * values, then lets non-empty configured values override them, then applies defaults and clamps
 * the registration interval. As a side effect it writes the final ProductUri into the server
 * description of each endpoint of the application. The results are exposed as settable properties.
 */
namespace NormeTra.UaServer
{
    #region Using Directives
    using System;
    using System.Diagnostics;
    using System.IO;
    using System.Net;
    using System.Reflection;

    using NormeTra.UaBase;
    #endregion

    /// <summary>
    /// The settings of the server.
    /// </summary>
    public class ServerSettings
    {
        #region Constructors
        public ServerSettings(ApplicationInstanceBase application)
        {
            if (application == null)
            {
                throw new ArgumentNullException(nameof(application));
            }

            // A missing extension is replaced by an empty instance, so every later read of
            // settings needs no null check.
            var settings = application.GetConfigurationExtension<UaSchema.ServerSettings>(true, null);
            if (settings == null)
            {
                settings = new UaSchema.ServerSettings();
            }

            // ProductName prefers the application's configured product name, then the application
            // name; the assembly product attribute below is used only when both are empty.
            ProductName = application.ApplicationSettings.ProductName;
            if (String.IsNullOrEmpty(ProductName))
            {
                ProductName = application.ApplicationName;
            }

            // Assembly metadata is read when any one of the four configured identity strings is
            // empty; configured non-empty values still override these fallbacks near the end of
            // the constructor.
            if (String.IsNullOrEmpty(settings.ProductName) || String.IsNullOrEmpty(settings.ManufacturerName) || String.IsNullOrEmpty(settings.SoftwareVersion) || String.IsNullOrEmpty(settings.BuildNumber))
            {
                var entryAssembly = Assembly.GetEntryAssembly();
                if (entryAssembly != null)
                {
                    foreach (var attribute in entryAssembly.GetCustomAttributes(true))
                    {
                        if (attribute is AssemblyProductAttribute product && !String.IsNullOrEmpty(product.Product))
                        {
                            if (String.IsNullOrEmpty(ProductName))
                            {
                                ProductName = product.Product;
                            }
                        }
                        else if (attribute is AssemblyCompanyAttribute company)
                        {
                            ManufacturerName = company.Company;
                        }
                        else if (attribute is AssemblyFileVersionAttribute fileVersion)
                        {
                            var parts = fileVersion.Version.Split(new[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
                            SoftwareVersion = String.Empty;
                            BuildNumber = String.Empty;

                            for (int ii = 0; ii < parts.Length; ii++)
                            {
                                if (ii > 2)
                                {
                                    if (!String.IsNullOrEmpty(BuildNumber))
                                    {
                                        BuildNumber += ".";
                                    }

                                    BuildNumber += parts[ii];
                                }
                                else
                                {
                                    if (!String.IsNullOrEmpty(SoftwareVersion))
                                    {
                                        SoftwareVersion += ".";
                                    }

                                    SoftwareVersion += parts[ii];
                                }
                            }
                        }
                    }
                }
                else
                {
                    // These placeholders replace ProductName even when it was already taken from
                    // the application settings.
                    TraceBase<TraceServerModuleInfo>.Warning("Setting value for ProductName, ManufacturerName, SoftwareVersion and BuildNumber from entry assembly failed, since Assembly.GetEntryAssembly() returns null.");
                    ProductName = "ProductName";
                    ManufacturerName = "ManufacturerName";
                    SoftwareVersion = String.Empty;
                    BuildNumber = String.Empty;
                }
            }

            // ProductUri comes from the application first, then from the configured settings, and
            // is derived from ApplicationUri only when both are empty.
            ProductUri = application.ProductUri;
            if (String.IsNullOrEmpty(ProductUri))
            {
                ProductUri = settings.ProductUri;
            }

            if (String.IsNullOrEmpty(ProductUri))
            {
                // The derived URI swaps the host name for the manufacturer name with spaces turned
                // into underscores, then collapses "::" to ":". Example: "urn:myhost:Server" with
                // host "myhost" and manufacturer "Maker One" gives "urn:Maker_One:Server"; with a
                // null manufacturer the host is removed, giving "urn::Server" and then
                // "urn:Server".
                ProductUri = application.ApplicationUri;

                string hostName = Dns.GetHostName();
                string manufacturer = String.IsNullOrEmpty(settings.ManufacturerName) ? ManufacturerName : settings.ManufacturerName;
                if (manufacturer != null)
                {
                    manufacturer = manufacturer.Replace(' ', '_');
                }

                if (ProductUri.Contains(hostName))
                {
                    ProductUri = ProductUri.Replace(hostName, manufacturer);
                    ProductUri = ProductUri.Replace("::", ":");
                }

                // This pass runs only when the URI holds the host name in upper case, which the
                // exact replace above can miss; the loop replaces the first case-insensitive match
                // with the manufacturer. Example: host "myhost" and URI "urn:MYHOST:Server" give
                // "urn:Maker_One:Server".
                string upperHostName = Dns.GetHostName().ToUpperInvariant();
                if (ProductUri.Contains(upperHostName))
                {
                    for (int ii = 0; ii < ProductUri.Length; ii++)
                    {
                        if (ProductUri.Substring(ii).StartsWith(upperHostName, StringComparison.OrdinalIgnoreCase))
                        {
                            string original = ProductUri;
                            ProductUri = original.Substring(0, ii);
                            ProductUri += manufacturer;
                            ProductUri += original.Substring(ii + upperHostName.Length);
                            ProductUri = ProductUri.Replace("::", ":");
                            break;
                        }
                    }
                }
            }

            // The build date falls back to the executable's last write time in UTC, but only when
            // none is configured; DateTime.MinValue counts as not configured.
            if (settings.BuildDate == DateTime.MinValue)
            {
                var entryAssembly = Assembly.GetEntryAssembly();
                if (entryAssembly != null)
                {
                    string location = entryAssembly.Location;
                    // When the entry assembly has no file location, the main module path of the
                    // current process is used instead.
                    if (String.IsNullOrEmpty(location))
                    {
                        location = Process.GetCurrentProcess().MainModule?.FileName;
                    }

                    if (!String.IsNullOrEmpty(location))
                    {
                        var fileInfo = new FileInfo(location);
                        if (fileInfo.Exists)
                        {
                            BuildDate = fileInfo.LastWriteTimeUtc;
                        }
                    }
                }
            }

            // Each endpoint advertises the final ProductUri, so this must follow the derivation
            // above.
            foreach (EndpointDescription endpoint in application.Endpoints)
            {
                endpoint.Server.ProductUri = ProductUri;
            }

            // Configured non-empty values override every fallback derived above; a configured
            // BuildDate of DateTime.MinValue keeps the file-based date.
            ProductName = String.IsNullOrEmpty(settings.ProductName) ? ProductName : settings.ProductName;
            ManufacturerName = String.IsNullOrEmpty(settings.ManufacturerName) ? ManufacturerName : settings.ManufacturerName;
            SoftwareVersion = String.IsNullOrEmpty(settings.SoftwareVersion) ? SoftwareVersion : settings.SoftwareVersion;
            BuildNumber = String.IsNullOrEmpty(settings.BuildNumber) ? BuildNumber : settings.BuildNumber;
            BuildDate = settings.BuildDate == DateTime.MinValue ? BuildDate : settings.BuildDate;
            IsAuditActivated = settings.IsAuditActivated;

            // Only null selects the default; a configured empty array is kept as it is. The same
            // holds for the server profiles and the capabilities.
            if (settings.AvailableLocaleIds != null)
            {
                AvailableLocaleIds = settings.AvailableLocaleIds;
            }
            else
            {
                AvailableLocaleIds = new[] { "en-US" };
            }

            if (settings.AvailableServerProfiles != null)
            {
                AvailableServerProfiles = settings.AvailableServerProfiles;
            }
            else
            {
                AvailableServerProfiles = new[]
                {
                    "http://opcfoundation.org/UA-Profile/Server/StandardUA",
                    "http://opcfoundation.org/UA-Profile/Server/DataAccess",
                    "http://opcfoundation.org/UA-Profile/Server/Methods",
                    "http://opcfoundation.org/UA-Profile/Server/StandardEventSubscription"
                };
            }

            // Registration is enabled when no DiscoveryRegistration section exists; otherwise its
            // Enabled flag decides, and RegistrationInterval stays 0 when the section is absent.
            RegistrationEnabled = true;

            if (settings.DiscoveryRegistration != null)
            {
                RegistrationEnabled = settings.DiscoveryRegistration.Enabled;
                RegistrationInterval = settings.DiscoveryRegistration.RegistrationInterval;
                DisableRegisterServer2 = settings.DiscoveryRegistration.DisableRegisterServer2;

                if (!String.IsNullOrEmpty(settings.DiscoveryRegistration.Url))
                {
                    // An ill-formed URL is logged and ignored, which leaves DiscoveryServerUrl
                    // null so the localhost default below applies.
                    if (!Uri.IsWellFormedUriString(settings.DiscoveryRegistration.Url, UriKind.Absolute))
                    {
                        TraceBase<TraceServerInternalModuleInfo>.Error("DiscoveryRegistration.Url is not a valid URL. Using default URL. ({0})", settings.DiscoveryRegistration.Url);
                    }
                    else
                    {
                        DiscoveryServerUrl = new Uri(settings.DiscoveryRegistration.Url);
                    }
                }
            }

            if (settings.Capabilities != null)
            {
                Capabilities = settings.Capabilities;
            }
            else
            {
                Capabilities = new[] { "DA" };
            }

            DisableUseLeafCertificateOnlyForSignature = settings.DisableUseLeafCertificateOnlyForSignature;
            AllowDepreciatedPolicies = settings.AllowDepreciatedPolicies;

            if (DiscoveryServerUrl == null)
            {
                DiscoveryServerUrl = new Uri("opc.tcp://localhost:4840");
            }

            // The interval is clamped to 30..600. Example: 1000 becomes 600 with a log entry, 10
            // becomes 30 with a log entry, and 0 becomes 30 without one because of the != 0
            // checks; a negative value also becomes 30 and is logged.
            if (RegistrationInterval != 0 && RegistrationInterval > 600)
            {
                TraceBase<TraceServerModuleInfo>.Info("Overriding RegistrationInterval Setting with maximum of {0}.", 600);
            }

            RegistrationInterval = Math.Min(600, RegistrationInterval);

            if (RegistrationInterval != 0 && RegistrationInterval < 30)
            {
                TraceBase<TraceServerModuleInfo>.Info("Overriding RegistrationInterval Setting with minimum of {0}.", 30);
            }

            RegistrationInterval = Math.Max(30, RegistrationInterval);

            // SupportedPollingIntervals stays null unless a non-empty array is configured.
            if (settings.SupportedPollingIntervals != null && settings.SupportedPollingIntervals.Length != 0)
            {
                SupportedPollingIntervals = settings.SupportedPollingIntervals;
            }

            RoleConfigurationsFilePath = settings.RoleConfigurationsFilePath;

            // RedundancyCapabilities, UserIdentitySettings and HistoryCapabilities stay null when
            // they are not configured.
            if (settings.RedundancyCapabilities != null)
            {
                RedundancyCapabilities = settings.RedundancyCapabilities;
            }

            if (settings.UserIdentity != null)
            {
                UserIdentitySettings = settings.UserIdentity;
            }

            if (settings.HistoryCapabilities != null)
            {
                HistoryCapabilities = settings.HistoryCapabilities;
            }

            DisableNodeManagementServices = settings.DisableNodeManagementServices;
            DisableQueryServices = settings.DisableQueryServices;
        }
        #endregion

        #region Public Properties
        public string ProductUri { get; set; }

        public string ProductName { get; set; }

        public string ManufacturerName { get; set; }

        public string SoftwareVersion { get; set; }

        public string BuildNumber { get; set; }

        public DateTime BuildDate { get; set; }

        public bool IsAuditActivated { get; set; }

        public string[] AvailableLocaleIds { get; set; }

        public string[] AvailableServerProfiles { get; set; }

        public string[] Capabilities { get; set; }

        public uint[] SupportedPollingIntervals { get; set; }

        public bool DisableUseLeafCertificateOnlyForSignature { get; set; }

        public bool AllowDepreciatedPolicies { get; set; }

        public Uri DiscoveryServerUrl { get; set; }

        public bool RegistrationEnabled { get; set; }

        public int RegistrationInterval { get; set; }

        public bool DisableRegisterServer2 { get; set; }

        public string RoleConfigurationsFilePath { get; set; }

        public UaSchema.RedundancyCapabilities RedundancyCapabilities { get; set; }

        public UaSchema.HistoryCapabilities HistoryCapabilities { get; set; }

        public UaSchema.UserIdentitySettings UserIdentitySettings { get; set; }

        public bool DisableNodeManagementServices { get; set; }

        public bool DisableQueryServices { get; set; }
        #endregion
    }
}
