using System;
using Ralrevio.Collector.XchangeObjects.Attributes;
using Newtonsoft.Json;


namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Data o dĺžke spustania ETL procesu.
    /// </summary>
    public class LogDataEtlDuration: LogData
    {
        /// <summary>
        /// Vytvorí novú inštanciu triedy <see cref="LogDataEtlDuration"/>
        /// </summary>
        public LogDataEtlDuration()
            : base()
        {
            // Value1 holds the fixed type text. Only Value4 is mapped here, and it holds the
            // duration as free text with no parsing.
            this.Value1 = "ETL duration log";
        }

        /// <summary>
        /// Typ loga.
        /// </summary>
        [JsonIgnore]
        public string Type { get { return this.Value1; } }
        /// <summary>
        /// Dĺžka trvania.
        /// </summary>
        [JsonIgnore]
        public string Duration
        {
            get { return this.Value4; }
            set { this.Value4 = value; }
        }
    }
}
