/*
 * Abstract base for SOAP web service wrappers that authenticate with ICredentials or cookies. A
 * derived class picks its SoapHttpClientProtocol subclass by setting ServiceType. That setter
 * builds, or takes from a cache, a runtime subclass that also implements IServiceClient, wraps it
 * in a miveRenWebServiceProxy<> for the server path and stores that as the proxied object. Until
 * then there is no proxy, so ServiceRelativePath and Timeout are kept in fields and copied onto
 * the proxy when it is created. They can therefore be set before or after ServiceType. Web calls
 * then go through InvokeWebMethod.
 */
using System;
using System.Net;
using System.Collections.Concurrent;
using System.Reflection;
using System.Reflection.Emit;
using System.Web.Services.Protocols;
using RallaVik.DMF.Interop.Internal;
using RallaVik.SharePoint.WebServices.Core;

namespace RallaVik.DMF.Interop
{
    [Obsolete("This is a backwards compatible shim that only supports ICredential and CookieContainer authentication methods. Consider using WebServiceBase<T> for Authorization header support required by Azure AD authentication.")]
    public abstract class WebServiceBase : ProxyObject
    {
        #region Private Fields

        /// <summary>
        /// Server path given to every proxy this instance creates.
        /// </summary>
        private readonly string _serverPath;
        /// <summary>
        /// Pending values kept while no proxy exists; CreateServiceProxy copies them onto each new
        /// proxy.
        /// </summary>
        private int _timeout;
        private string _serviceRelativePath;

        /// <summary>
        /// Runtime-built proxy types keyed by the SOAP service type and shared by all instances, so
        /// a built type is reused rather than emitted again.
        /// </summary>
        private static readonly ConcurrentDictionary<Type, Type> s_serviceProxyTypes = new ConcurrentDictionary<Type, Type>();

        #endregion

        #region Static Constructor

        static WebServiceBase()
        {
            // Ensure DMF's ICredentialProvider implementations are registered
            CredentialProviderUtility.EnsureProviders();
        }

        #endregion

        #region Constructor

        public WebServiceBase(string serverPath)
            : base(null)
        {
            _serverPath = serverPath;
        }

        #endregion

        #region Private Properties

        /// <summary>
        /// The constructor passes no object to the base, so until ServiceType is set there is no
        /// proxy; the members below guard for that with null-conditional access.
        /// </summary>
        internal ImvSpWebServiceProxy Object => Unwrap<ImvSpWebServiceProxy>();

        #endregion

        #region Protected Methods and Properties

        /// <summary>
        /// Has no guard for a missing proxy, so ServiceType must be set before the first web call.
        /// </summary>
        protected object InvokeWebMethod(Func<object> func)
        {
            return Object.InvokeWebMethod(func);
        }

        protected SoapHttpClientProtocol Service
        {
            get { return Object?.Service; }
            // Without a proxy the assigned value is dropped, not stored.
            set { if (Object != null) Object.Service = value; }
        }

        protected Type ServiceType
        {
            get { return Service?.GetType(); }
            set
            {
                // Assigning the type the current service already has leaves the existing proxy and
                // its settings untouched; any other type replaces the proxy.
                if (Service?.GetType() == value)
                {
                    return;
                }
                base.Object = CreateServiceProxy(value);
            }
        }

        protected string ServiceRelativePath
        {
            // The proxy's value wins; the field is the fallback when there is no proxy or the
            // proxy reports null.
            get { return Object?.ServiceRelativePath ?? _serviceRelativePath; }
            set
            {
                // Also kept in the field so that a proxy created later receives it.
                _serviceRelativePath = value;
                if (Object != null) Object.ServiceRelativePath = value;
            }
        }

        protected int Timeout
        {
            // With no proxy, Object?.Timeout is null and the pending field value is returned.
            get { return Object?.Timeout ?? _timeout; }
            set
            {
                _timeout = value;
                if (Object != null) Object.Timeout = value;
            }
        }

        #endregion

        #region Service Proxy Type Generation

        private ImvSpWebServiceProxy CreateServiceProxy(Type serviceType)
        {
            // Explicit interface implementations in emitted code are private virtual methods tied
            // to the interface member with DefineMethodOverride.
            const MethodAttributes privateVirtualMethod = MethodAttributes.Private | MethodAttributes.Virtual;
            // FamANDAssem (2) | Family (4) = 6, the value of MethodAttributes.Public, so these
            // accessors come out public virtual hidebysig specialname, the shape a compiler gives
            // auto-property accessors.
            const MethodAttributes propertyModifiers = MethodAttributes.FamANDAssem | MethodAttributes.Family |
                                                       MethodAttributes.Virtual | MethodAttributes.HideBySig |
                                                       MethodAttributes.SpecialName;
            // Rejects other types before anything is emitted; this surfaces as an
            // ArgumentException from the ServiceType setter.
            if (!typeof(SoapHttpClientProtocol).IsAssignableFrom(serviceType))
            {
                throw new ArgumentException("ServiceType must derive from SoapHttpClientProtocol.");
            }

            // A service type already seen reuses its cached type, so later proxies only cost an
            // instance creation.
            Type proxyType = s_serviceProxyTypes.GetOrAdd(
                serviceType,
                _ => BuildProxyType(serviceType));

            // Closes the generic proxy over the emitted type and calls the constructor that takes
            // the server path.
            var serviceProxy = (ImvSpWebServiceProxy)Activator.CreateInstance(typeof(miveRenWebServiceProxy<>).MakeGenericType(proxyType), _serverPath);

            // Only meaningful pending values are copied: a blank path or a timeout of 0 leaves the
            // proxy's own defaults in place. For example, Timeout = 30000 set before ServiceType
            // reaches the proxy here.
            if (!string.IsNullOrWhiteSpace(_serviceRelativePath)) serviceProxy.ServiceRelativePath = _serviceRelativePath;
            if (_timeout != 0) serviceProxy.Timeout = _timeout;

            return serviceProxy;

            #region Proxy Type Builder Methods

            // Emits a public class named after the service type that inherits from it and adds
            // IServiceClient. It implements Url, Credentials and CookieContainer by calling the
            // inherited SOAP members, and AuthorizationHeader as an auto-property with its own
            // field.
            Type BuildProxyType(Type serviceType)
            {
                var typeBuilder = DynamicTypeBuilder.CreatePublicClass($"{serviceType.Name}", serviceType);
                typeBuilder.AddInterfaceImplementation(typeof(IServiceClient));

                // IServiceClient.Url
                var getUrlMethodBuilder = CreateGetMethodBuilder<Uri>(
                    typeBuilder,
                    "IServiceClient.get_Url",
                    il =>
                    {
                        // IL: load this, call the inherited string Url getter, pass the result to
                        // Uri(string) and return it. A null or relative Url makes that constructor
                        // throw when IServiceClient.Url is read.
                        il.Emit(OpCodes.Ldarg_0);
                        il.EmitCall(OpCodes.Call, serviceType.GetProperty("Url").GetGetMethod(), null);
                        il.Emit(OpCodes.Newobj, typeof(Uri).GetConstructor(new Type[] { typeof(string) }));
                        il.Emit(OpCodes.Ret);
                    });

                typeBuilder.DefineMethodOverride(
                    getUrlMethodBuilder,
                    typeof(IServiceClient).GetProperty("Url").GetGetMethod());

                // IServiceClient.Credentials
                var getCredentialsMethodBuilder = CreateGetMethodBuilder<ICredentials>(
                    typeBuilder,
                    "IServiceClient.get_Credentials",
                    il =>
                    {
                        // Returns the inherited Credentials value directly; the call opcode binds
                        // to the base getter non-virtually.
                        il.Emit(OpCodes.Ldarg_0);
                        il.EmitCall(OpCodes.Call, serviceType.GetProperty("Credentials").GetGetMethod(), null);
                        il.Emit(OpCodes.Ret);
                    });

                typeBuilder.DefineMethodOverride(
                    getCredentialsMethodBuilder,
                    typeof(IServiceClient).GetProperty("Credentials").GetGetMethod());

                var setCredentialsMethodBuilder = CreateSetMethodBuilder<ICredentials>(
                    typeBuilder,
                    "IServiceClient.set_Credentials",
                    il =>
                    {
                        il.Emit(OpCodes.Ldarg_0);
                        il.Emit(OpCodes.Ldarg_1);
                        il.EmitCall(OpCodes.Call, serviceType.GetProperty("Credentials").GetSetMethod(), null);
                        il.Emit(OpCodes.Nop);
                        il.Emit(OpCodes.Ret);
                    });

                typeBuilder.DefineMethodOverride(
                    setCredentialsMethodBuilder, 
                    typeof(IServiceClient).GetProperty("Credentials").GetSetMethod());

                // IServiceClient.CookieContainer
                var getCookieContainerMethodBuilder = CreateGetMethodBuilder<CookieContainer>(
                    typeBuilder,
                    "IServiceClient.get_CookieContainer",
                    il =>
                    {
                        il.Emit(OpCodes.Ldarg_0);
                        il.EmitCall(OpCodes.Call, serviceType.GetProperty("CookieContainer").GetGetMethod(), null);
                        il.Emit(OpCodes.Ret);
                    });

                typeBuilder.DefineMethodOverride(
                    getCookieContainerMethodBuilder,
                    typeof(IServiceClient).GetProperty("CookieContainer").GetGetMethod());

                var setCookieContainerMethodBuilder = CreateSetMethodBuilder<CookieContainer>(
                    typeBuilder,
                    "IServiceClient.set_CookieContainer",
                    il =>
                    {
                        il.Emit(OpCodes.Ldarg_0);
                        il.Emit(OpCodes.Ldarg_1);
                        il.EmitCall(OpCodes.Call, serviceType.GetProperty("CookieContainer").GetSetMethod(), null);
                        il.Emit(OpCodes.Nop);
                        il.Emit(OpCodes.Ret);
                    });

                typeBuilder.DefineMethodOverride(
                    setCookieContainerMethodBuilder, 
                    typeof(IServiceClient).GetProperty("CookieContainer").GetSetMethod());

                // IServiceClient.AuthorizationHeader
                var authorizationHeaderPropertyBuilder =
                    CreatePropertyBuilder<string>(typeBuilder, "AuthorizationHeader");

                // SoapHttpClientProtocol has no AuthorizationHeader member, so the header only
                // lives in the emitted backing field; both generated accessors are bound to the
                // interface accessors.
                typeBuilder.DefineMethodOverride(
                    authorizationHeaderPropertyBuilder.GetGetMethod(),
                    typeof(IServiceClient).GetProperty("AuthorizationHeader").GetGetMethod());
                typeBuilder.DefineMethodOverride(
                    authorizationHeaderPropertyBuilder.GetSetMethod(),
                    typeof(IServiceClient).GetProperty("AuthorizationHeader").GetSetMethod());

                // Finishes the type; no members can be added to this builder afterwards.
                return typeBuilder.CreateType();
            }

            // Defines a parameterless method returning T whose body the caller emits; it
            // implements nothing until the caller binds it with DefineMethodOverride.
            MethodBuilder CreateGetMethodBuilder<T>(TypeBuilder typeBuilder, string methodName, Action<ILGenerator> methodBody)
            {
                var getterBuilder = typeBuilder.DefineMethod(
                    methodName,
                    privateVirtualMethod,
                    typeof(T),
                    Type.EmptyTypes);
                var getIL = getterBuilder.GetILGenerator();
                methodBody(getIL);
                return getterBuilder;
            }

            MethodBuilder CreateSetMethodBuilder<T>(TypeBuilder typeBuilder, string methodName, Action<ILGenerator> methodBody)
            {
                var setterBuilder = typeBuilder.DefineMethod(
                    methodName,
                    privateVirtualMethod,
                    null,
                    new Type[] { typeof(T) });
                var setIL = setterBuilder.GetILGenerator();
                methodBody(setIL);
                return setterBuilder;
            }

            PropertyBuilder CreatePropertyBuilder<T>(TypeBuilder typeBuilder, string propertyName)
            {
                // Backing field named the way the C# compiler names auto-property fields.
                var fieldBuilder = typeBuilder.DefineField($"<{propertyName}>k__BackingField", typeof(T), FieldAttributes.Private);
                var propertyBuilder = typeBuilder.DefineProperty(propertyName, PropertyAttributes.HasDefault, typeof(T), null);
                // The get_ and set_ names match the interface accessor names these methods are
                // bound to, and SetGetMethod and SetSetMethod below attach them to the property.
                var getterBuilder = typeBuilder.DefineMethod($"get_{propertyName}", propertyModifiers, typeof(T), Type.EmptyTypes);
                var getIL = getterBuilder.GetILGenerator();
                getIL.Emit(OpCodes.Ldarg_0);
                getIL.Emit(OpCodes.Ldfld, fieldBuilder);
                getIL.Emit(OpCodes.Ret);
                var setterBuilder = typeBuilder.DefineMethod($"set_{propertyName}", propertyModifiers, null, new Type[] { typeof(T) });
                var setIL = setterBuilder.GetILGenerator();
                setIL.Emit(OpCodes.Ldarg_0);
                setIL.Emit(OpCodes.Ldarg_1);
                setIL.Emit(OpCodes.Stfld, fieldBuilder);
                setIL.Emit(OpCodes.Ret);
                propertyBuilder.SetGetMethod(getterBuilder);
                propertyBuilder.SetSetMethod(setterBuilder);
                return propertyBuilder;
            }

            #endregion
        }

        #endregion
    }
}
