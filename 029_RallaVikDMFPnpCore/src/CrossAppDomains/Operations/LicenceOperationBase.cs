/*
 * Checks product licences from inside a separate app domain by loading a licence-check assembly
 * from a given folder and calling its licensing type through reflection. BaseExecute asks for the
 * provisioner licence and then the migrator licence through GetLicence. It turns each object
 * returned into a status result with CheckLicence and picks which result to return. Every failure
 * is caught in BaseExecute and rethrown as one exception whose text gathers inner messages, loader
 * errors and the operation's settings. Because its lease never expires, an instance can be called
 * from another app domain for as long as that domain lives.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Text;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Shared;
using RallaVik.Solutions.Provisioning.Shared.Domain.Response;

namespace RallaVik.DMF.PnpCore.CrossAppDomains.Operations
{
    internal abstract class LicenceOperationBase : MarshalByRefObject
    {
        /// <summary>
        /// This file name is combined with the directory passed to the constructor, and the type
        /// name below must exist in that assembly.
        /// </summary>
        protected const string LicenceCheckAssemblyFullName = "RallaVik.Solutions.Provisioning.LicenceCheck.dll";
        protected const string MiverenLicensingTypeName = "RallaVik.Solutions.Provisioning.LicenceCheck.MiverenLicensing";

        /// <summary>
        /// Product codes are passed one at a time to the licensing method and also prefix the
        /// result messages.
        /// </summary>
        protected const string ProvisionerProductCode = "MIVEREN";
        protected const string MigratorProductCode = "Migration";

        /// <summary>
        /// Besides their normal use, the directory, URL and resolve directories are written into
        /// every error message built by ThrowCrossAppDomainException.
        /// </summary>
        protected readonly string _licenceCheckAssemblyDirectory;
        protected readonly Assembly _licenceCheckAssembly;
        protected readonly IClientContextFactory _factory;
        protected readonly string[] _directories;
        protected readonly string _webAppUrl;

        public override object InitializeLifetimeService()
        {
            // The handler will now never expire
            return null;
        }

        /// <summary>
        /// This message is put on the None result when neither licence exists; it is empty unless a
        /// derived class overrides it.
        /// </summary>
        protected virtual string NoLicenceMessage { get; } = String.Empty;

        protected LicenceOperationBase(IClientContextFactory factory, string webApplicationUrl, string licenceCheckAssemblyDirectory,
            string[] assemblyResolveDirectories)
        {
            _licenceCheckAssemblyDirectory = licenceCheckAssemblyDirectory;

            // The assembly is loaded eagerly, so a missing or unloadable file fails construction
            // rather than the first check.
            _licenceCheckAssembly = Assembly.LoadFrom(System.IO.Path.Combine(_licenceCheckAssemblyDirectory, LicenceCheckAssemblyFullName));

            _factory = factory;
            _webAppUrl = webApplicationUrl;
            _directories = assemblyResolveDirectories;
        }

        /// <summary>
        /// The provisioner licence is checked before the migration licence. A Valid or IsExpiring
        /// result is returned at once. Otherwise an expired provisioner result is preferred over an
        /// expired migrator one. None with DateTime.MinValue is returned only when neither licence
        /// exists. Example: MIVEREN expired and Migration valid gives the Migration result; both
        /// expired gives the MIVEREN result.
        /// </summary>
        protected ILicenceCheckResult BaseExecute(string licenceDirectory, string methodName)
        {

            try
            {
                // Check the provisioner licence first (we need to check the expiry date). If it doesn't exist or has expired then check the migration licence.
                ILicenceCheckResult provisionerLicenceCheckResult = null;

                // A null result from GetLicence means the licence is absent, and its check is
                // skipped.
                object miverenLicence = GetLicence(licenceDirectory, methodName, ProvisionerProductCode);
                if (miverenLicence != null)
                {
                    provisionerLicenceCheckResult = CheckLicence(miverenLicence, ProvisionerProductCode);

                    if (HasValidLicence(provisionerLicenceCheckResult))
                    {
                        return provisionerLicenceCheckResult;
                    }
                }

                ILicenceCheckResult migratorLicenceCheckResult = null;

                object migratorLicence = GetLicence(licenceDirectory, methodName, MigratorProductCode);
                if (migratorLicence != null)
                {
                    migratorLicenceCheckResult = CheckLicence(migratorLicence, MigratorProductCode);
                    if (HasValidLicence(migratorLicenceCheckResult))
                    {
                        return migratorLicenceCheckResult;
                    }
                }

                if (provisionerLicenceCheckResult != null)
                {
                    return provisionerLicenceCheckResult;
                }

                if (migratorLicenceCheckResult != null)
                {
                    return migratorLicenceCheckResult;
                }

                return new LicenceCheckResult
                {
                    LicenceStatus = LicenceStatus.None,
                    ExpiryDate = DateTime.MinValue,
                    Message = NoLicenceMessage
                };
            }
            catch (Exception ex)
            {
                // ThrowSerialisableException returns the exception rather than throwing it, which
                // is why the throw is here. The licence directory is added to the settings listed
                // in the message.
                throw ThrowSerialisableException("Licence Check Error", ex, new Dictionary<string, string>()
                {
                    {"licenceDirectory",licenceDirectory}
                });
            }
        }

        /// <summary>
        /// Only Valid and IsExpiring count as usable; Expired, None or any other status falls
        /// through to the next check.
        /// </summary>
        private bool HasValidLicence(ILicenceCheckResult licenceCheckResult)
        {
            switch (licenceCheckResult.LicenceStatus)
            {
                case LicenceStatus.Valid:
                case LicenceStatus.IsExpiring:
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Builds a new licensing object on each call from the factory, the web application URL and
        /// the licence directory. It then calls the method named by methodName, which must take
        /// exactly one List&lt;string&gt;, passing a one-item list that holds productCode. Whatever
        /// that method returns, including null, is passed back unchanged. A missing constructor,
        /// type or method raises IntegrationException, which BaseExecute wraps.
        /// </summary>
        protected object GetLicence(string licenceDirectory, string methodName, string productCode)
        {
            var productCodes = new List<String>()
            {
                productCode
            };

            var constructor = ReflectionHelper.GetConstructor(_licenceCheckAssembly, MiverenLicensingTypeName, 3)
                ?? throw new IntegrationException("Unable to resolve the " + MiverenLicensingTypeName + " constructor.");

            var licensing = constructor.Invoke(new object[] { _factory, _webAppUrl, licenceDirectory});

            var method = (_licenceCheckAssembly.GetType(MiverenLicensingTypeName)
                ?? throw new IntegrationException("Unable to resolve type " + MiverenLicensingTypeName + "."))
                .GetMethod(methodName, new Type[] { productCodes.GetType() })
                ?? throw new IntegrationException("Unable to resolve the " + MiverenLicensingTypeName + " method.");

            var result = method.Invoke(licensing, new object[] {productCodes});

            return result;
        }

        /// <summary>
        /// Reads IsExpired, ExpiryDate and IsExpiring by name from whatever object the licensing
        /// method returned. Expired is tested first, so a licence flagged both expired and expiring
        /// reports Expired, and IsExpiring is read only when the licence has not expired.
        /// ExpiryDate is stored unchanged, while the message shows it converted to local time as a
        /// short date. A Valid result carries a null message.
        /// </summary>
        protected ILicenceCheckResult CheckLicence(object miverenLicence, string productCode)
        {
            var miverenLicenceType = miverenLicence.GetType();

            var isExpiredPropName = "IsExpired";
            var isExpired = (Boolean)(miverenLicenceType.GetProperty(isExpiredPropName)
                ?? throw new IntegrationException("Unable to resolve the " + isExpiredPropName + " property."))
                .GetValue(miverenLicence);

            var expiryDatePropName = "ExpiryDate";
            var expiryDate = (DateTime)(miverenLicenceType.GetProperty(expiryDatePropName)
                ?? throw new IntegrationException("Unable to resolve the " + expiryDatePropName + " property."))
                .GetValue(miverenLicence);

            var localExpiryDate = expiryDate.ToLocalTime().ToShortDateString();

            if (isExpired)
            {
                return new LicenceCheckResult
                {
                    LicenceStatus = LicenceStatus.Expired,
                    ExpiryDate = expiryDate,
                    Message = productCode + " license for destination server expired on " + localExpiryDate +  ". Please contact RallaVik for support."
                };
            }

            var isExpiringPropName = "IsExpiring";
            var isExpiring = (Boolean)(miverenLicenceType.GetProperty(isExpiringPropName)
                ?? throw new IntegrationException("Unable to resolve the " + isExpiringPropName + " property."))
                .GetValue(miverenLicence);

            if (isExpiring)
            {
                return new LicenceCheckResult
                {
                    LicenceStatus = LicenceStatus.IsExpiring,
                    ExpiryDate = expiryDate,
                    Message = productCode + " licence is about to expire. Expiry date: " + localExpiryDate
                };
            }
            
            return new LicenceCheckResult
            {
                LicenceStatus = LicenceStatus.Valid,
                ExpiryDate = expiryDate,
                Message = null
            };
        }

        /// <summary>
        /// Despite its name, this returns the exception for the caller to throw. The exception is
        /// an XmlSchemaValidationException found in the inner chain: for that case
        /// AddInnerException throws an AssemblyLoadException directly.
        /// </summary>
        protected Exception ThrowSerialisableException(string source, Exception ex, Dictionary<string, string> otherSettings)
        {
            var sb = new StringBuilder();

            sb.AppendLine(source + ". " + ex.Message + " ");
            AddInnerException(ex, sb);

            return ThrowCrossAppDomainException(ex, sb, otherSettings);
        }

        /// <summary>
        /// Loader errors are collected only from the exception and its direct inner exception. If
        /// either is a ReflectionTypeLoadException, the result is an AssemblyLoadException without
        /// the full exception dump. Otherwise the result is an IntegrationException ending with the
        /// exception's ToString output.
        /// </summary>
        private Exception ThrowCrossAppDomainException(Exception ex, StringBuilder sb, Dictionary<string, string> otherSettings)
        {
            var exLoader = AddLoaderExceptions(ex, sb);
            var innerExLoader = false;

            if (ex.InnerException != null)
            {
                innerExLoader = AddLoaderExceptions(ex.InnerException, sb);
            }

            sb.AppendLine("Settings");

            sb.AppendLine("webApplicationUrl='" + _webAppUrl + "'");
            sb.AppendLine("licenceCheckAssemblyDirectory='" + _licenceCheckAssemblyDirectory + "'");
            sb.AppendLine("assemblyResolveDirectories='" + String.Join(", ", _directories)  + "'");

            foreach (var otherSetting in otherSettings)
            {
                sb.AppendLine(otherSetting.Key + "='" + otherSetting.Value + "'");
            }

            if (exLoader || innerExLoader)
            {
                return new AssemblyLoadException(sb.ToString());
            }

            sb.Append(string.Format("Exception={0}", ex));
            return new IntegrationException(sb.ToString());
        }

        /// <summary>
        /// Walks the inner chain recursively and stops at the first inner exception that is missing
        /// or has a blank message. With A wrapping B wrapping C, it appends B's message and then
        /// C's, but if B's message is blank, C is never visited.
        /// </summary>
        private void AddInnerException(Exception ex, StringBuilder sb)
        {
            if (ex.InnerException != null && !String.IsNullOrWhiteSpace(ex.InnerException.Message))
            {

                if (ex.InnerException is System.Xml.Schema.XmlSchemaValidationException xmlEx)
                {
                    throw new AssemblyLoadException("The XML is invalid.\n" + xmlEx.Message);
                }
                
                sb.AppendLine("Inner Exception: " + ex.InnerException.Message + " ");
                AddInnerException(ex.InnerException, sb);
            }
        }

        /// <summary>
        /// Appends each loader exception message under a heading numbered from 1. It returns true
        /// whenever the exception is a ReflectionTypeLoadException, even if its list is empty.
        /// </summary>
        private bool AddLoaderExceptions(Exception ex, StringBuilder sb)
        {
            var reflectionLoaderEx = ex as ReflectionTypeLoadException;
            if (reflectionLoaderEx != null)
            {
                var loaderExceptions = reflectionLoaderEx.LoaderExceptions;

                for (int loaderIndex = 0; loaderIndex < loaderExceptions.Length; loaderIndex++)
                {
                    sb.AppendLine(string.Format("Assembly Loading Exception {0}", loaderIndex + 1));
                    sb.AppendLine(loaderExceptions[loaderIndex].Message);
                }

                return true;
            }

            return false;
        }
    }
}
