using System;
using System.Collections.Generic;

namespace Ralrevio.Collector.XchangeObjects
{
    /// <summary>
    /// Data posielané na remote.Collector.
    /// </summary>
    public class UserRequestData
    {
        #region constants

        /// <summary>
        /// Sufix default mailu
        /// </summary>
        private const string DEFAULT_EMAIL_SUFIX = "unknown@mail.example";

        #endregion

        #region readonly fields

        /// <summary>
        /// Používateľové akcie.
        /// </summary>
        public readonly IEnumerable<UserActionLog> UserLogs;
        /// <summary>
        /// Používateľove informácie.
        /// </summary>
        public readonly UserInfo UserInfo;

        #endregion

        #region ctor

        /// <summary>
        /// Vytvorí novú inštanciu triedy <see cref="UserRequestData"/>.
        /// </summary>
        /// <param name="userLogs">Používateľské akcie.</param>
        /// <param name="userInfo">Používateľove informácie.</param>
        public UserRequestData(IEnumerable<UserActionLog> userLogs, UserInfo userInfo)
        {
            // Both arguments are required, and a null argument throws before any field is set.
            if (userLogs == null)
                throw new ArgumentNullException("userLogs");
            if (userInfo == null)
                throw new ArgumentNullException("userInfo");

            // The enumerable is stored as given without being copied or enumerated, so later
            // changes to the source show through.
            this.UserLogs = userLogs;
            this.UserInfo = userInfo;

            // Only when both Email and CustomerID are blank does this write a placeholder email,
            // which mutates the caller's UserInfo. The value is the product name, a dot, then the
            // suffix. With ProductType left at NONE, the result starts with "NONE.".
            if (string.IsNullOrWhiteSpace(userInfo.Email) && string.IsNullOrWhiteSpace(userInfo.CustomerID))
                userInfo.Email = string.Format("{0}.{1}", userInfo.GetProductName(), DEFAULT_EMAIL_SUFIX);
        }

        #endregion
    }
}
