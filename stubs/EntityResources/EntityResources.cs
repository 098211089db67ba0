// Stand-in for the embedded resources of System.Data.Entity.dll, which Mono's copy ships without: this
// assembly carries them (see the .csproj) and answers the application domain's ResourceResolve for them.
using System;
using System.Reflection;
using System.Web;

namespace EntityResources
{
    /// <summary>Supplies EF4's schema resources (and the SqlClient provider manifest) under Mono.</summary>
    public static class EntityResourceSupplier
    {
        static bool installed;

        /// <summary>Call once before the first ObjectContext is made.</summary>
        public static void Install()
        {
            lock (typeof(EntityResourceSupplier))
            {
                if (installed) return;
                AppDomain.CurrentDomain.ResourceResolve += (sender, e) =>
                {
                    var own = typeof(EntityResourceSupplier).Assembly;
                    return own.GetManifestResourceInfo(e.Name) != null ? own : null;
                };
                installed = true;
            }
        }
    }

    /// <summary>Installs the resources in a web application: named in web.config's modules.</summary>
    public class EntityResourcesModule : IHttpModule
    {
        public void Init(HttpApplication context) { EntityResourceSupplier.Install(); }
        public void Dispose() { }
    }
}
