/*
 * Base class that hooks four handlers onto the events of the configuration singleton in Install
 * and removes them in Dispose. Subclasses override only the empty handlers they need. While it is
 * installed, the configuration holds delegates to this listener, so Dispose is the only way to
 * detach it.
 */
using System;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog
{
    /// <summary>
    /// Base of the listeners that follow changes made in the settings dialog: once installed it passes
    /// the configuration's change events to the Ev* methods a subclass overrides.
    /// </summary>
    internal abstract class ConfigListener : IDisposable
    {
        /// <summary>
        /// Makes Install and Dispose idempotent, so the handlers are never attached twice and a
        /// second Dispose does nothing.
        /// </summary>
        private bool _installed;

        public void Install()
        {
            if (_installed)
            {
                return;
            }

            NwbcConfiguration config = NwbcConfiguration.Instance;
            config.PropertyChanged += EvPropertyChanged;
            config.ServiceAdded += EvServiceAdded;
            config.ServiceDeleted += EvServiceDeleted;
            config.ServiceRenamed += EvServiceRenamed;
            _installed = true;
        }

        public void Dispose()
        {
            if (!_installed)
            {
                return;
            }

            NwbcConfiguration config = NwbcConfiguration.Instance;
            config.PropertyChanged -= EvPropertyChanged;
            config.ServiceAdded -= EvServiceAdded;
            config.ServiceDeleted -= EvServiceDeleted;
            config.ServiceRenamed -= EvServiceRenamed;
            _installed = false;
        }

        protected virtual void EvPropertyChanged(CfgProperty property)
        {
        }

        protected virtual void EvServiceAdded(LandscapeService service)
        {
        }

        protected virtual void EvServiceDeleted(ConfigurationObject configurationObject)
        {
        }

        protected virtual void EvServiceRenamed(LandscapeService service, string oldName, string newName)
        {
        }
    }
}
