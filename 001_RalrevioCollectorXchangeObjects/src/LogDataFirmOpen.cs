using System;
using Ralrevio.Collector.XchangeObjects.Attributes;
using Newtonsoft.Json;


namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Data o otvorení firiem používateľom.
    /// </summary>
    public class LogDataFirmOpen: LogData
    {
        /// <summary>
        /// Vytvorí novú inštanciu triedy <see cref="LogDataFirmOpen"/>.
        /// </summary>
        public LogDataFirmOpen()
            : base()
        {
            // Value1 holds the fixed type text. The typed properties below are JsonIgnore views
            // over Value2 to Value6, so only those slots reach the wire.
            this.Value1 = "Firm open log";
        }

        /// <summary>
        /// Typ loga.
        /// </summary>
        [JsonIgnore]
        public string Type { get { return this.Value1; } }
        /// <summary>
        /// Id zákazníka.
        /// </summary>
        [JsonIgnore]
        public string CustomerID
        {
            get { return this.Value2; }
            set { this.Value2 = value; }
        }
        /// <summary>
        /// Id firmy.
        /// </summary>
        [JsonIgnore]
        public string CompanyID
        {
            get { return this.Value3; }
            set { this.Value3 = value; }
        }
        /// <summary>
        /// Názov firmy.
        /// </summary>
        [JsonIgnore]
        public string FirmName
        {
            get { return this.Value4; }
            set { this.Value4 = value; }
        }
        /// <summary>
        /// Id firmy.
        /// </summary>
        [JsonIgnore]
        public string FirmID
        {
            get { return this.Value5; }
            set { this.Value5 = value; }
        }
        /// <summary>
        /// Počet otvorení.
        /// </summary>
        [JsonIgnore]
        public int? OpenCount
        {
            // Returns null when Value6 is null, not numeric or out of int range. For example, "3"
            // gives 3 and "" gives null.
            get
            {
                int count;
                if (int.TryParse(this.Value6, out count))
                    return count;
                return null;
            }
            set
            {
                // Null is kept as null rather than converted, so the count round-trips as absent.
                if (value == null)
                    this.Value6 = null;
                else
                    this.Value6 = value.ToString();
            }
        }
    }
}
