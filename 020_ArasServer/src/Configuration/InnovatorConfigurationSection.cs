/*
 * Binds a configuration section holding a Conversion element with processing cycles and a
 * DefaultVaults collection, both keyed by their DB attribute. Each collection records elements as
 * the configuration system creates them and exposes a typed enumerator, so callers can foreach
 * over ProcessingCycle or DefaultVault directly. Validators on ProcessingCycle reject out-of-range
 * Interval and MaxBatch values when the section is read.
 */
namespace Aras.Server.Configuration
{
    using System.Configuration;

    public class InnovatorConfigurationSection : ConfigurationSection
    {
        [ConfigurationProperty("Conversion")]
        public ConversionElement Conversion
        {
            get { return (ConversionElement) this["Conversion"]; }
            set { this["Conversion"] = value; }
        }

        [ConfigurationProperty("DefaultVaults")]
        public DefaultVaultCollection DefaultVaults
        {
            get { return (DefaultVaultCollection) this["DefaultVaults"]; }
        }
    }

    public class ConversionElement : ConfigurationElement
    {
        [ConfigurationProperty("ProcessingCycles")]
        public ProcessingCycleCollection ProcessingCycles
        {
            get { return (ProcessingCycleCollection) this["ProcessingCycles"]; }
        }
    }

    /// <summary>
    /// BasicMap collection whose items are cycle elements keyed by DB.
    /// </summary>
    [ConfigurationCollection(typeof(ProcessingCycleCollection), AddItemName="cycle", CollectionType=ConfigurationElementCollectionType.BasicMap)]
    public class ProcessingCycleCollection : ConfigurationElementCollection, System.Collections.Generic.IEnumerable<ProcessingCycle>
    {
        public ProcessingCycleCollection()
        {
            _list = new System.Collections.Generic.List<ProcessingCycle>();
        }

        /// <summary>
        /// Each element the base creates through this override is also appended to _list, which the
        /// typed enumerator walks in creation order.
        /// </summary>
        protected override ConfigurationElement CreateNewElement()
        {
            var result = new ProcessingCycle();
            _list.Add(result);
            return result;
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            return ((ProcessingCycle)element).DB;
        }

        /// <summary>
        /// new hides the base enumerator, so foreach over a variable of this type yields
        /// ProcessingCycle items taken from _list.
        /// </summary>
        public new System.Collections.Generic.IEnumerator<ProcessingCycle> GetEnumerator()
        {
            return _list.GetEnumerator();
        }

        private readonly System.Collections.Generic.List<ProcessingCycle> _list;
    }

    public class ProcessingCycle : ConfigurationElement
    {
        /// <summary>
        /// Required key attribute that identifies each cycle within the collection.
        /// </summary>
        [ConfigurationProperty("DB", IsKey = true, IsRequired = true)]
        public string DB
        {
            get { return (string)this["DB"]; }
            set { this["DB"] = value; }
        }

        /// <summary>
        /// User and Password take their attribute defaults when a cycle omits them.
        /// </summary>
        [ConfigurationProperty("User", DefaultValue = "vadmin")]
        public string User
        {
            get { return (string)this["User"]; }
            set { this["User"] = value; }
        }

        [ConfigurationProperty("Password", DefaultValue = "vadmin")]
        public string Password
        {
            get { return (string)this["Password"]; }
            set { this["Password"] = value; }
        }

        /// <summary>
        /// Values below 3000 fail validation when the section is loaded, e.g. Interval="1000". 3000
        /// itself passes because ExcludeRange is false.
        /// </summary>
        [ConfigurationProperty("Interval", DefaultValue = 3000)]
        [IntegerValidator(MinValue=3000, ExcludeRange=false)]
        public int Interval
        {
            get { return (int)this["Interval"]; }
            set { this["Interval"] = value; }
        }

        /// <summary>
        /// MaxBatch must be at least 1, so MaxBatch="0" fails validation.
        /// </summary>
        [ConfigurationProperty("MaxBatch", DefaultValue = 1)]
        [IntegerValidator(MinValue=1, ExcludeRange=false)]
        public int MaxBatch
        {
            get { return (int)this["MaxBatch"]; }
            set { this["MaxBatch"] = value; }
        }
    }

    /// <summary>
    /// Same pattern as ProcessingCycleCollection, for vault elements keyed by DB.
    /// </summary>
    [ConfigurationCollection(typeof(DefaultVaultCollection), AddItemName = "vault", CollectionType = ConfigurationElementCollectionType.BasicMap)]
    public class DefaultVaultCollection : ConfigurationElementCollection, System.Collections.Generic.IEnumerable<DefaultVault>
    {
        public DefaultVaultCollection()
        {
            _list = new System.Collections.Generic.List<DefaultVault>();
        }

        protected override ConfigurationElement CreateNewElement()
        {
            var result = new DefaultVault();
            _list.Add(result);
            return result;
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            return ((DefaultVault)element).DB;
        }

        public new System.Collections.Generic.IEnumerator<DefaultVault> GetEnumerator()
        {
            return _list.GetEnumerator();
        }

        private readonly System.Collections.Generic.List<DefaultVault> _list;
    }

    public class DefaultVault : ConfigurationElement
    {
        [ConfigurationProperty("DB", IsKey = true, IsRequired = true)]
        public string DB
        {
            get { return (string)this["DB"]; }
            set { this["DB"] = value; }
        }

        [ConfigurationProperty("ID", DefaultValue = "")]
        public string Id
        {
            get { return (string)this["ID"]; }
            set { this["ID"] = value; }
        }
    }
}
