// Stand-in for the maker's licensing SDK: argument checks.
using System;

namespace Ralrevio.Licenses.Utils.Helpers
{
    public static class Check
    {
        public static void NotNull(object value, string name)
        {
            if (value == null)
                throw new ArgumentNullException(name);
        }
    }
}
