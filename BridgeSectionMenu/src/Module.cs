/*
 * Registers the plugin: the host initializer lists the Module type, and Module's Initialize runs
 * the base setup and then starts the section window management service singleton.
 */
using System.Windows.Forms;
using Topomatic.ApplicationPlatform.Plugins;
using BridgeSectionMenu.Services;

namespace BridgeSectionMenu
{
    #region class ApplicationPlatform    ‐‐‐    Module
    using System;

    using Topomatic.ApplicationPlatform.Plugins;

    /// <summary>
    /// Plugin Module Inıtializer
    /// </summary>
    public class Module : PluginInitializator
    {
        public override void Initialize(PluginFactory factory)
        {
            // The base initialization runs before the service is started.
            base.Initialize(factory);
            // Modül yüklendiğinde Section Window service'ini başlat
            SectionWindowManagementService.Instance.Start();
        }
    }


    /// <summary>
    /// Module host initiailizer
    /// </summary>
    public class ModulePluginHost : PluginHostInitializator
    {
        protected override Type[] GetTypes()
        {
            // Module is the only type handed to the host.
            return new Type[] {
                typeof(Module),
            };
        }
    }
    #endregion class ApplicationPlatform    ‐‐‐    Module  
}
