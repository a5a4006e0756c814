using System;
using Ralrevio.Collector.XchangeObjects.Types;


namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Odpoveď z remote.Collectora.
    /// </summary>
    public class CollectorResponseData
    {
        #region private fields

        /// <summary>
        /// Defaults to GeneralError in the constructor, so a reply whose result is never set reads
        /// as a failure rather than OK.
        /// </summary>
        private eResultType _Result;
        private string _Message;
        private string _SalesManagoEventID;
        #endregion

        #region public constructor

        /// <summary>
        /// Default constructor.
        /// </summary>
        public CollectorResponseData()
        {
            // Starts as a failure, so only an explicit assignment reports success. Enum.Default
            // would be GeneralError anyway, because it is the first member.
            this.Result = eResultType.GeneralError;
        }
        #endregion

        #region public properties

        /// <summary>
        /// Výsledok spracovania.
        /// </summary>
        public eResultType Result
        {
            get { return _Result; }
            set { _Result = value; }
        }
        /// <summary>
        /// Správa.
        /// </summary>
        public string Message
        {
            get { return _Message; }
            set { _Message = value; }
        }
        /// <summary>
        /// id udalosti pre pripadnu registraciu do SalesManago modulu
        /// </summary>
        public string SalesManagoEventID
        {
            get { return _SalesManagoEventID; }
            set { _SalesManagoEventID = value; }
        }
        #endregion

        #region public methods

        /// <summary>
        /// ToString override
        /// </summary>
        public override string ToString()
        {
            // Formats as "Result; Message", for example "OK; " when Message is null, because
            // String.Format writes null as empty.
            return String.Format("{0}; {1}", this.Result.ToString(), this.Message);
        }

        #endregion
    }
}
