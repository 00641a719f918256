/*
 * Lists card types by size; the named members take values 0 to 6 in declaration order, with
 * Unknown fixed at 99.
 */
namespace Symelor.Lodging.Mifare.Common
{
    using System;

    /// <summary>
    /// Holds all card sizes.
    /// </summary>
    [Serializable()]
    public enum MifareCardSize
    {
        UltraLight,
        
        UltraLight_C,
        
        Classic_1K,
        
        Classic_Mini,
        
        Classic_4K,

        Classic_2KPlus,

        Classic_4KPlus,

        Unknown = 99
    }
}
