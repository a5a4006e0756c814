using Ralrevio.Collector.XchangeObjects;
using System;


namespace Ralrevio.Collector.XchangeObjects.Attributes
{
    /// <summary>
    /// Atribút značí, že tagovaná vlastnosť objektu <see cref="LogData"/>
    /// sa bude ukladať do remote.Collectoru.
    /// </summary>
    public class LogDataValueAttribute : Attribute
    {
        /// <summary>
        /// Vytvorí novú inštanciu triedy <see cref="LogDataValueAttribute"/>.
        /// </summary>
        public LogDataValueAttribute()
            :base()
        { }
    }
}
