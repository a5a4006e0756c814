/*
 * Records a run of the automatic analysis email job. The type label goes in Value1, the variant in
 * Value4, and the analysis and sent-email counts go in Value5 and Value6 as text. Value2 and
 * Value3 are not mapped here, so they stay null unless set through the base properties.
 */
using System;
using Ralrevio.Collector.XchangeObjects.Attributes;
using Newtonsoft.Json;


namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Data o automatickej analýze email.
    /// </summary>
    public class LogDataAutomaticAnalyseEmail: LogData
    {
        /// <summary>
        /// Vytvorí novú inštanciu triedy <see cref="LogDataAutomaticAnalyseEmail"/>.
        /// </summary>
        public LogDataAutomaticAnalyseEmail()
            : base()
        {
            // Value1 is the label that marks this record's kind once it is serialized, because the
            // typed properties below are excluded from JSON.
            this.Value1 = "Auto analyse email log";
        }

        /// <summary>
        /// Typ loga.
        /// </summary>
        [JsonIgnore]
        public string Type { get { return this.Value1; } }
        /// <summary>
        /// Variant.
        /// </summary>
        [JsonIgnore]
        public string Variant
        {
            get { return this.Value4; }
            set { this.Value4 = value; }
        }
        /// <summary>
        /// Počet vykonaných analýz.
        /// </summary>
        [JsonIgnore]
        public int? AnalyseCount
        {
            // Reads the count back from its text form. For example "12" gives 12, while null,
            // "abc" or a value beyond int range such as "3000000000" fails TryParse and gives
            // null.
            get
            {
                int count;
                if (int.TryParse(this.Value5, out count))
                    return count;
                return null;
            }
            set
            {
                // A null count clears the slot, so it round-trips as null instead of as "0".
                if (value == null)
                    this.Value5 = null;
                else
                    this.Value5 = value.ToString();
            }
        }
        /// <summary>
        /// Počet odoslaných emailov.
        /// </summary>
        [JsonIgnore]
        public int? EmailCount
        {
            get
            {
                int count;
                // EmailCount uses the same text conversion as AnalyseCount, but on Value6. For
                // example, setting it to 5 stores "5" and reading it back gives 5.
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
