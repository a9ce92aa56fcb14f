// Stands in for the OWIN self-host: Owin.IAppBuilder, Microsoft.Owin.Hosting.WebApp,
// Microsoft.Owin.OwinStartupAttribute and Microsoft.Owin.Cors. WebApp.Start finds the
// program's startup class, lets it configure an app builder, and serves what it mapped
// (the SignalR hubs) over HttpListener.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Threading.Tasks;

namespace Owin
{
    public interface IAppBuilder
    {
        IDictionary<string, object> Properties { get; }

        IAppBuilder Use(object middleware, params object[] args);
    }
}

namespace Microsoft.Owin
{
    /// <summary>Names the startup class of an assembly.</summary>
    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public partial class OwinStartupAttribute : Attribute
    {
        public OwinStartupAttribute(Type startupType)
        {
            StartupType = startupType;
        }

        public Type StartupType { get; private set; }
    }
}

namespace Microsoft.Owin.Cors
{
    /// <summary>Cross-origin policy; the self-host answers every origin when AllowAll is used.</summary>
    public partial class CorsOptions
    {
        public static readonly CorsOptions AllowAll = new CorsOptions { AllowAnyOrigin = true };

        public bool AllowAnyOrigin { get; set; }
    }
}

namespace Owin
{
    public static partial class CorsExtensions
    {
        public static IAppBuilder UseCors(this IAppBuilder builder, Microsoft.Owin.Cors.CorsOptions options)
        {
            return builder.Use(options);
        }
    }
}

namespace Microsoft.Owin.Hosting
{
    using Microsoft.AspNet.SignalR.Hosting;
    using IAppBuilder = global::Owin.IAppBuilder;

    public static partial class WebApp
    {
        /// <summary>Starts serving at url with the startup class found by convention (OwinStartup attribute or a class named Startup).</summary>
        public static IDisposable Start(string url)
        {
            Type startupType = FindStartupType(Assembly.GetCallingAssembly());
            if (startupType == null)
            {
                throw new EntryPointNotFoundException("No startup class (OwinStartup attribute or class named Startup) was found.");
            }
            return Start(url, Activator.CreateInstance(startupType));
        }

        public static IDisposable Start<TStartup>(string url)
        {
            return Start(url, Activator.CreateInstance(typeof(TStartup)));
        }

        public static IDisposable Start(string url, Action<IAppBuilder> startup)
        {
            AppBuilder builder = new AppBuilder();
            startup(builder);
            return builder.Serve(url);
        }

        private static IDisposable Start(string url, object startup)
        {
            MethodInfo configuration = startup.GetType().GetMethod("Configuration", new[] { typeof(IAppBuilder) });
            if (configuration == null)
            {
                throw new EntryPointNotFoundException("The startup class " + startup.GetType().FullName + " has no Configuration(IAppBuilder) method.");
            }
            return Start(url, builder => configuration.Invoke(startup, new object[] { builder }));
        }

        private static Type FindStartupType(Assembly calling)
        {
            List<Assembly> assemblies = new List<Assembly>();
            if (Assembly.GetEntryAssembly() != null)
            {
                assemblies.Add(Assembly.GetEntryAssembly());
            }
            assemblies.Add(calling);
            foreach (Assembly assembly in assemblies)
            {
                OwinStartupAttribute attribute = assembly.GetCustomAttributes(typeof(OwinStartupAttribute), false).OfType<OwinStartupAttribute>().FirstOrDefault();
                if (attribute != null)
                {
                    return attribute.StartupType;
                }
            }
            foreach (Assembly assembly in assemblies)
            {
                Type type = SafeTypes(assembly).FirstOrDefault(t => t.Name == "Startup" && t.GetMethod("Configuration", new[] { typeof(IAppBuilder) }) != null);
                if (type != null)
                {
                    return type;
                }
            }
            return null;
        }

        internal static IEnumerable<Type> SafeTypes(Assembly assembly)
        {
            try
            {
                return assembly.GetTypes();
            }
            catch (ReflectionTypeLoadException ex)
            {
                return ex.Types.Where(t => t != null);
            }
        }
    }
}

namespace Microsoft.Owin.Host.HttpListener
{
    /// <summary>Marks the HttpListener server that WebApp.Start uses.</summary>
    public sealed partial class OwinHttpListener
    {
    }
}
