using System;
using Ralrevio.Collector.XchangeObjects.Attributes;
using Newtonsoft.Json;


namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Data o akciach používateľa.
    /// </summary>
    public class LogDataAction: LogData
    {
        /// <summary>
        /// Vytvorí novú inštanciu triedy <see cref="LogDataAction"/>.
        /// </summary>
        public LogDataAction()
            :base()
        {
            // Value1 holds the fixed type text. Value2 to Value6 hold the mapped fields, and only
            // these six slots are serialized because the typed properties carry JsonIgnore.
            this.Value1 = "Action log";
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
        /// Názov akcie.
        /// </summary>
        [JsonIgnore]
        public string ActionName
        {
            get { return this.Value4; }
            set { this.Value4 = value; }
        }
        /// <summary>
        /// Popis akcie.
        /// </summary>
        [JsonIgnore]
        public string Description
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
            // Returns null when Value6 is null, not numeric or out of int range. For example, "12"
            // gives 12 and "abc" gives null.
            get
            {
                int count;
                if (int.TryParse(this.Value6, out count))
                    return count;
                return null;
            }
            // Null clears the slot instead of storing an empty string, so the getter reads it back
            // as null.
            set
            {
                if (value == null)
                    this.Value6 = null;
                else
                    this.Value6 = value.ToString();
            }
        }
    }
}
