/*
 * Records a user opening a form. The type label goes in Value1, the customer and company IDs in
 * Value2 and Value3, the form identifier in Value4, and the view and record counts in Value5 and
 * Value6. The counts are kept as text in the base slots, and their nullable int properties convert
 * in both directions, so the JSON the collector receives holds only strings.
 */
using System;
using Ralrevio.Collector.XchangeObjects.Attributes;
using Newtonsoft.Json;


namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Data o otvorení formy používateľom.
    /// </summary>
    public class LogDataForm: LogData
    {
        /// <summary>
        /// Vytvorí novú inštanciu triedy <see cref="LogDataForm"/>
        /// </summary>
        public LogDataForm()
            : base()
        {
            // This label in Value1 is the only thing in the serialized slots that marks the record
            // as a form log.
            this.Value1 = "Form log";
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
        /// Názov formy.
        /// </summary>
        [JsonIgnore]
        public string FormID
        {
            // FormID shares Value4 with the name and GUID properties of other log types, so Value4
            // means something different for each label in Value1.
            get { return this.Value4; }
            set { this.Value4 = value; }
        }
        /// <summary>
        /// Počet zobrazení.
        /// </summary>
        [JsonIgnore]
        public int? ViewCount
        {
            get
            {
                int count;
                // Parses the stored view count. For example "3" gives 3, while a null, empty,
                // non-numeric or out-of-range slot gives null instead of throwing.
                if (int.TryParse(this.Value5, out count))
                    return count;
                return null;
            }
            set
            {
                // Setting null clears Value5. Any other value is stored as its ToString text, so 7
                // becomes "7".
                if (value == null)
                    this.Value5 = null;
                else
                    this.Value5 = value.ToString();
            }
        }
        /// <summary>
        /// Počet záznamov.
        /// </summary>
        [JsonIgnore]
        public int? RecordCount
        {
            get
            {
                int count;
                // Works like ViewCount but on Value6. If another writer puts "n/a" in Value6,
                // RecordCount reads back as null.
                if (int.TryParse(this.Value6, out count))
                    return count;
                return null;
            }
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
