using System;
using Ralrevio.Collector.XchangeObjects.Attributes;
using Newtonsoft.Json;


namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Data o otváraní analýzy.
    /// </summary>
    public class LogDataAnalyseOpen: LogData
    {
        /// <summary>
        /// Vytvorí novú inštanciu triedy <see cref="LogDataAnalyseOpen"/>.
        /// </summary>
        public LogDataAnalyseOpen()
            : base()
        {
            // Value1 holds the fixed type text. Value2 and Value3 have no typed view in this
            // class, so they stay null unless set through the base class.
            this.Value1 = "Analyse open log";
        }

        /// <summary>
        /// Typ loga.
        /// </summary>
        [JsonIgnore]
        public string Type { get { return this.Value1; } }
        /// <summary>
        /// GUID analýzy.
        /// </summary>
        [JsonIgnore]
        public string Guid
        {
            get { return this.Value4; }
            set { this.Value4 = value; }
        }
        /// <summary>
        /// Názov analýzy.
        /// </summary>
        [JsonIgnore]
        public string Name
        {
            get { return this.Value5; }
            set { this.Value5 = value; }
        }
        /// <summary>
        /// Počet otvorení analýzy.
        /// </summary>
        [JsonIgnore]
        public int? OpenCount
        {
            // Returns null when Value6 is null, not numeric or beyond int range. For example, "4"
            // gives 4.
            get
            {
                int count;
                if (int.TryParse(this.Value6, out count))
                    return count;
                return null;
            }
            set
            {
                // Null clears the slot, and other values are stored as their decimal string.
                if (value == null)
                    this.Value6 = null;
                else
                    this.Value6 = value.ToString();
            }
        }


    }
}
