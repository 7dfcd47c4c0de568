/*
 * Base for settings groups that wrap a shared Settings object and a default-value flag; only
 * derived types can construct it, and both values are set once in the constructor.
 */
using SafePSTMonitor.Common.SpbClient.Data;

namespace JaldaRel.Settings
{
    public class SettingsGroup
    {
        protected SettingsGroup(SafePSTMonitor.Common.SpbClient.Data.Settings settings, bool isDefaultValue)
        {
            this.Settings = settings;
            this.DefaultValue = isDefaultValue;
        }

        protected SafePSTMonitor.Common.SpbClient.Data.Settings Settings { get; private set; }

        protected bool DefaultValue { get; private set; }
    }
}
