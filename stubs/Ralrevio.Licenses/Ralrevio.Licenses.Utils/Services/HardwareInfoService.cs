// Stand-in for the maker's licensing SDK: the service that describes this computer to the licence server.
namespace Ralrevio.Licenses.Utils.Services
{
    /// <summary>
    /// Nothing is sent anywhere by the stand-in, so it has nothing to describe.
    /// </summary>
    public class HardwareInfoService
    {
    }
}
