using System;
using Ralrevio.Collector.XchangeObjects.Attributes;
using Newtonsoft.Json;


namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Data o používateľovi Olymp systému.
    /// </summary>
    public class LogUserInfo: LogData
    {
        /// <summary>
        /// Vytvorí novú inštanciu triedy <see cref="LogUserInfo"/>
        /// </summary>
        public LogUserInfo()
            : base()
        {
            // Value1 holds the fixed type text. Unlike the event logs, CustomerID sits in Value4
            // here, not Value2.
            this.Value1 = "User info log";
        }

        /// <summary>
        /// Typ loga.
        /// </summary>
        [JsonIgnore]
        public string Type { get { return this.Value1; } }
        /// <summary>
        /// Meno používateľa.
        /// </summary>
        [JsonIgnore]
        public string UserName
        {
            // Value2 holds the user name in this type, while the event logs use Value2 for the
            // customer id.
            get { return this.Value2; }
            set { this.Value2 = value; }
        }
        /// <summary>
        /// Meno firmy, v ktorej je používateľ prihlásený.
        /// </summary>
        [JsonIgnore]
        public string FirmName
        {
            get { return this.Value3; }
            set { this.Value3 = value; }
        }
        /// <summary>
        /// ID zákazníka.
        /// </summary>
        [JsonIgnore]
        public string CustomerID
        {
            // This is mapped to Value4. Code reading Value2 for a customer id gets the user name
            // instead.
            get { return this.Value4; }
            set { this.Value4 = value; }
        }
        /// <summary>
        /// Verzia.
        /// </summary>
        [JsonIgnore]
        public string Version
        {
            get { return this.Value5; }
            set { this.Value5 = value; }
        }
    }
}
