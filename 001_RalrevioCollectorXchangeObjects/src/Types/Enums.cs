/*
 * Holds the enums shared by the collector exchange types: event kinds with fixed numeric codes,
 * product kinds whose names give default email prefixes, and processing results.
 */
namespace Ralrevio.Collector.XchangeObjects.Types
{
    /// <summary>
    /// The codes are explicit and grouped into ranges (1–2, 100, 200, 300, 1000–1005, 9999), so new
    /// members need their own fixed numbers.
    /// </summary>
    public enum eEventType
    {
        NONE = 0,
        FormOpen = 1,
        DoAction = 2,
        ButtonClick = 100,
        SupportAction = 200,
        FirmOpen = 300,
        EtlDuration = 1000,
        AutomaticAnalyseEmail = 1001,
        AnalyseOpen = 1002,
        DashboardOpen = 1003,
        UserInfo = 1004,
        ComputerInfo = 1005,

        Other = 9999
    }
    /// <summary>
    /// The members take implicit values from 0 upward in declaration order, so inserting a member
    /// renumbers every member after it.
    /// </summary>
    public enum eProductType
    {
        NONE,
        ALFAplus,
        Olymp,
        Omega,
        CENKROSplus,
        ONIX,
        NEO,
        iRALREVIO,
        HYPO,
        MEMO

    };
    /// <summary>
    /// Výstupy
    /// </summary>
    public enum eResultType
    {
        /// <summary>
        /// At 0 this is the default value, so an unset result reads as an error.
        /// </summary>
        GeneralError,
        OK,
        FAIL,
        /// <summary>
        /// Nie je pripojenie na internet
        /// </summary>
        NoInternetConnection
    };
}
