using System.Configuration;
using System.Linq;

namespace Brinofen.Configuration.WorkManager
{
    /// <summary>
    /// &lt;WorkManager&gt;&lt;add name="..." minIds="0" batchSize="50" threads="4" /&gt;&lt;/WorkManager&gt;:
    /// the batch size and thread count a named job uses, chosen by how many ids it has to process.
    /// </summary>
    public class WorkManagerConfigurationSection : ConfigurationSection
    {
        [ConfigurationProperty("", IsDefaultCollection = true)]
        public WorkSettingConfigurationCollection Settings
        {
            get { return (WorkSettingConfigurationCollection)base[""]; }
        }

        /// <summary>
        /// The setting of that name with the largest MinIds not above idCount, or null.
        /// </summary>
        public WorkSettingConfigurationElement FindWorkSetting(string configName, int idCount)
        {
            return Settings.Cast<WorkSettingConfigurationElement>()
                .Where(x => x.Name == configName && x.MinIds <= idCount)
                .OrderByDescending(x => x.MinIds)
                .FirstOrDefault();
        }
    }

    public class WorkSettingConfigurationCollection : ConfigurationElementCollection
    {
        protected override ConfigurationElement CreateNewElement()
        {
            return new WorkSettingConfigurationElement();
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            var setting = (WorkSettingConfigurationElement)element;
            return setting.Name + "|" + setting.MinIds;
        }
    }

    public class WorkSettingConfigurationElement : ConfigurationElement
    {
        [ConfigurationProperty("name", IsRequired = true)]
        public string Name { get { return (string)this["name"]; } }

        [ConfigurationProperty("minIds", DefaultValue = 0)]
        public int MinIds { get { return (int)this["minIds"]; } }

        [ConfigurationProperty("batchSize", DefaultValue = 50)]
        public int BatchSize { get { return (int)this["batchSize"]; } }

        [ConfigurationProperty("threads", DefaultValue = 1)]
        public int Threads { get { return (int)this["threads"]; } }
    }
}
