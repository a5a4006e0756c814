// Stand-in for the maker's licensing SDK: the licence server could not be reached.
using System;

namespace Ralrevio.Licenses.Client.Exceptions
{
    public class NoConnectionException : Exception
    {
        public NoConnectionException(string message) : base(message)
        {
        }
    }
}
