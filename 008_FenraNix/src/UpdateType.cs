/*
 * Bit flags naming update kinds; each value is a distinct power of two, so kinds combine with |.
 */
using System;

namespace FenraNix
{
    [Flags]
    public enum UpdateType
    {
        None = 0,
        AutoUpdate = 1,
        Resource = 2,
        Translations = 4,
        Config = 8,
        Warranty = 16,
        Disclaimer = 32,
        Learn = 64
    }
}
