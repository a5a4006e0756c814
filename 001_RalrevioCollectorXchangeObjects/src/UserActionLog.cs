/*
 * Wraps one LogData record together with its event kind and the moment the wrapper was created,
 * for sending in batches.
 */
using System;
using Ralrevio.Collector.XchangeObjects.Types;

namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Log o používateľskej akcii.
    /// </summary>
    public class UserActionLog
    {
        #region private fields

        private DateTime _Timestamp;
        /// <summary>
        /// Defaults to eEventType.NONE. Nothing here checks that this value matches the LogData
        /// subclass in Data.
        /// </summary>
        private eEventType _Type;
        private LogData _Data;
        #endregion

        #region public constructor

        /// <summary>
        /// Default constructor.
        /// </summary>
        public UserActionLog()
        {
            // Uses local time at construction, not at sending. Callers can overwrite it.
            this.Timestamp = DateTime.Now;
        }
        #endregion

        #region public properties

        public DateTime Timestamp
        {
            get { return _Timestamp; }
            set { _Timestamp = value; }
        }
        public eEventType Type
        {
            get { return _Type; }
            set { _Type = value; }
        }
        public LogData Data
        {
            get { return _Data; }
            set { _Data = value; }
        }
        #endregion
    }
}
