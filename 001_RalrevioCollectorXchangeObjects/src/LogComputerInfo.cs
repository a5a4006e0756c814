using System;
using Ralrevio.Collector.XchangeObjects.Attributes;
using Newtonsoft.Json;


namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Data o počítači, na ktorom beží Olymp.
    /// </summary>
    public class LogComputerInfo: LogData
    {
        /// <summary>
        /// Vytvorí novú inštanciu triedy <see cref="LogComputerInfo"/>
        /// </summary>
        public LogComputerInfo()
            : base()
        {
            // Value1 holds the fixed type text. Value2 to Value5 carry the hardware fields as
            // plain strings, and Value6 stays unused here.
            this.Value1 = "Computer info log";
        }

        /// <summary>
        /// Typ loga.
        /// </summary>
        [JsonIgnore]
        public string Type { get { return this.Value1; } }
        /// <summary>
        /// Pamäť počítača.
        /// </summary>
        [JsonIgnore]
        public string Memory
        {
            // Stored as text without parsing, so any unit or format the caller chooses passes
            // through unchanged.
            get { return this.Value2; }
            set { this.Value2 = value; }
        }
        /// <summary>
        /// Procesor.
        /// </summary>
        [JsonIgnore]
        public string Processor
        {
            get { return this.Value3; }
            set { this.Value3 = value; }
        }
        /// <summary>
        /// Rozlíšenie.
        /// </summary>
        [JsonIgnore]
        public string Resolution
        {
            // Stored as free text with no validation of its format.
            get { return this.Value4; }
            set { this.Value4 = value; }
        }
        /// <summary>
        /// Operačný systém.
        /// </summary>
        [JsonIgnore]
        public string OperatingSystem
        {
            get { return this.Value5; }
            set { this.Value5 = value; }
        }
    }
}
