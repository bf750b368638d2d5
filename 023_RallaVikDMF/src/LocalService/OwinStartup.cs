/*
 * Serves the Hangfire job dashboard from the OWIN pipeline at startup.
 */
using Hangfire;
using Owin;

namespace RallaVik.DMF.LocalService
{
    public class OwinStartup
    {
        public void Configuration(IAppBuilder app)
        {
            app.UseHangfireDashboard();
        }
    }
}
