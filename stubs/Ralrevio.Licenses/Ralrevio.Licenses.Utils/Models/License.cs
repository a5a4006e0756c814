// Stand-in for the maker's licensing SDK: a licence as the licence server issues it (plain JSON model).
using System;

namespace Ralrevio.Licenses.Utils.Models
{
    public class License<T>
    {
        public string LicenseNumber { get; set; }

        /// <summary>Product data of the licence (for string: JSON text with its attributes).</summary>
        public T Data { get; set; }

        public DateTime? Expires { get; set; }

        /// <summary>When the licence server last confirmed the licence.</summary>
        public DateTime LastChecked { get; set; }
    }
}
