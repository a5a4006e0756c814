/*
 * Holds six generic string slots (Value1 to Value6), each marked with LogDataValueAttribute, that
 * together carry one logged action. Typed subclasses give these slots meaningful names through
 * properties marked JsonIgnore, so Newtonsoft.Json writes only the six generic slots. Each
 * subclass constructor puts a fixed type label into Value1, and the collector tells the record
 * kinds apart by that label. Numeric subclass properties store their numbers as text in these
 * slots.
 */
using Ralrevio.Collector.XchangeObjects.Attributes;

namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Data do jednej akcie, rozlíšenej hodnotami od 1 po 6.
    /// </summary>
    public class LogData
    {
        #region private fields

        /// <summary>
        /// Every slot starts as null. A subclass count getter reads null as a failed parse and
        /// returns null, so an unset count stays null and never becomes 0.
        /// </summary>
        private string _Value1;
        private string _Value2;
        private string _Value3;
        private string _Value4;
        private string _Value5;
        private string _Value6;
        #endregion

        #region public properties

        /// <summary>
        /// Hodnota 1.
        /// </summary>
        [LogDataValue()]
        public string Value1
        {
            get { return _Value1; }
            set { _Value1 = value; }
        }
        /// <summary>
        /// Hodnota 2.
        /// </summary>
        [LogDataValue()]
        public string Value2
        {
            get { return _Value2; }
            set { _Value2 = value; }
        }
        /// <summary>
        /// Hodnota 3.
        /// </summary>
        [LogDataValue()]
        public string Value3
        {
            get { return _Value3; }
            set { _Value3 = value; }
        }
        /// <summary>
        /// Hodnota 4.
        /// </summary>
        [LogDataValue()]
        public string Value4
        {
            get { return _Value4; }
            set { _Value4 = value; }
        }
        /// <summary>
        /// Hodnota 5.
        /// </summary>
        [LogDataValue()]
        public string Value5
        {
            get { return _Value5; }
            set { _Value5 = value; }
        }
        /// <summary>
        /// Hodnota 6.
        /// </summary>
        [LogDataValue()]
        public string Value6
        {
            get { return _Value6; }
            set { _Value6 = value; }
        }
        #endregion
    }
}
