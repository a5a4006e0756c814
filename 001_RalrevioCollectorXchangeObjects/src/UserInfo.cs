/*
 * Identifies the sender of a batch: the application, passphrase, product kind, email, customer and
 * company IDs. UserRequestData reads Email and CustomerID, and when both are blank it builds a
 * default email from GetProductName.
 */
using System;
using Ralrevio.Collector.XchangeObjects.Types;

namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Údaje o používateľovi.
    /// </summary>
    public class UserInfo
    {
        #region private fields

        private string _ApplicationId;
        private string _PassPhrase;
        private eProductType _ProductType;
        private string _Email;
        private string _CustomerID;
        private string _CompanyID;
        #endregion

        #region public constructors

        /// <summary>
        /// Default constructor.
        /// </summary>
        public UserInfo()
        {
            // Sets the same value as the enum default of 0. A product set later changes the
            // default email prefix that UserRequestData builds.
            this.ProductType = eProductType.NONE;
        }
        #endregion

        #region public properties

        public string ApplicationId
        {
            get { return _ApplicationId; }
            set { _ApplicationId = value; }
        }
        public string PassPhrase
        {
            get { return _PassPhrase; }
            set { _PassPhrase = value; }
        }
        public eProductType ProductType
        {
            get { return _ProductType; }
            set { _ProductType = value; }
        }

        public string Email
        {
            get { return _Email; }
            set { _Email = value; }
        }
        public string CustomerID
        {
            get { return _CustomerID; }
            set { _CustomerID = value; }
        }
        public string CompanyID
        {
            get { return _CompanyID; }
            set { _CompanyID = value; }
        }
        #endregion

        #region public methods

        /// <summary>
        /// Vráti názov <see cref="ProductType"/>.
        /// </summary>
        public string GetProductName()
        {
            // Returns the member name, such as "NONE" for 0. An undefined value such as
            // (eProductType)42 gives null, and string.Format then turns that null into an empty
            // prefix.
            return Enum.GetName(typeof(eProductType), ProductType);
        }
        #endregion


    }
}
