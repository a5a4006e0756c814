using System;
using Ralrevio.Collector.XchangeObjects.Attributes;
using Newtonsoft.Json;


namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Data o akciach používateľa v supportnom menu.
    /// </summary>
    public class LogDataSupportAction: LogData
    {
        /// <summary>
        /// Vytvorí novú inštanciu triedy <see cref="LogDataSupportAction"/>.
        /// </summary>
        public LogDataSupportAction()
            : base()
        {
            // Value1 holds the fixed type text. The typed properties below are JsonIgnore views
            // over Value2 to Value6, and only those slots are serialized.
            this.Value1 = "Support action log";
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
        /// Názov supportnej akcie.
        /// </summary>
        [JsonIgnore]
        public string SupportAction
        {
            get { return this.Value4; }
            set { this.Value4 = value; }
        }
        /// <summary>
        /// Variant.
        /// </summary>
        [JsonIgnore]
        public string Variant
        {
            get { return this.Value5; }
            set { this.Value5 = value; }
        }
        /// <summary>
        /// Počet volaní akcie.
        /// </summary>
        [JsonIgnore]
        public int? UseCount
        {
            // Returns null when Value6 is null, not numeric or beyond int range. For example, "2"
            // gives 2 and "two" gives null.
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
