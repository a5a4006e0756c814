/*
 * WCF contract with three operations: an exchange of byte arrays, a call pairing client bytes with
 * a string message, and a Ping that returns bool.
 */
using System.ServiceModel;

namespace Ralrevio.OlympLicService
{
    [ServiceContract(Namespace = "http://Ralrevio.OlympLicService")]
    interface ILicService
    {
        [OperationContract]
        byte[] Introduction(byte[] message);

        [OperationContract]
        string ProcessMessage(byte[] client, string message);

        [OperationContract]
        bool Ping();
    }
}
