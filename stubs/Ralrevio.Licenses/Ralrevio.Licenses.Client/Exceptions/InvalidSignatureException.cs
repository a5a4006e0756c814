// Stand-in for the maker's licensing SDK: an answer of the licence server whose signature does not hold.
using System;

namespace Ralrevio.Licenses.Client.Exceptions
{
    public class InvalidSignatureException : Exception
    {
        public InvalidSignatureException(string message) : base(message)
        {
        }
    }
}
