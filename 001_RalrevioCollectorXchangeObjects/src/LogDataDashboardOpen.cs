using System;
using Ralrevio.Collector.XchangeObjects.Attributes;
using Newtonsoft.Json;


namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Data o otváraní dashboardu.
    /// </summary>
    public class LogDataDashboardOpen: LogData
    {
        /// <summary>
        /// Vytvorí novú inštanciu triedy <see cref="LogDataDashboardOpen"/>.
        /// </summary>
        public LogDataDashboardOpen()
            : base()
        {
            // Value1 holds the fixed type text. It uses the same slot layout as the analysis-open
            // log: Guid in Value4, Name in Value5 and the count in Value6.
            this.Value1 = "Dashboard open log";
        }

        /// <summary>
        /// Typ loga.
        /// </summary>
        [JsonIgnore]
        public string Type { get { return this.Value1; } }
        /// <summary>
        /// GUID dashboardu.
        /// </summary>
        [JsonIgnore]
        public string Guid
        {
            get { return this.Value4; }
            set { this.Value4 = value; }
        }
        /// <summary>
        /// Názov dashboardu.
        /// </summary>
        [JsonIgnore]
        public string Name
        {
            get { return this.Value5; }
            set { this.Value5 = value; }
        }
        /// <summary>
        /// Počet otvorení dashboardu.
        /// </summary>
        [JsonIgnore]
        public int? OpenCount
        {
            // Returns null when Value6 is null, not numeric or beyond int range. For example, "1"
            // gives 1.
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
