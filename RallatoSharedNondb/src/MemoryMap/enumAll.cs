/*
 * Bit values for memory-mapped file protection and view access; MapProtection is a Flags enum, so
 * a page value and section values can be OR-ed, e.g. PageReadWrite | SecCommit gives 0x08000004.
 */
using System;

namespace Rallato.Shared.Nondb.MemoryMap
{
    [Flags]
    public enum MapProtection:int
    {
        PageNone = 0,
        PageReadOnly = 0x02,
        PageReadWrite = 0x04,
        PageWriteCopy = 0x08,
        SecImage = 0x1000000,
        SecReserve = 0x4000000,
        SecCommit = 0x8000000,
        SecNoCache = 0x10000000,
    }
    public enum MapAccess:int
    {
        FileMapCopy = 0x0001,
        FileMapWrite = 0x0002,
        FileMapRead = 0x0004,
        /// <summary>
        /// 0x1f has the copy, write and read bits (0x1, 0x2, 0x4) all set.
        /// </summary>
        FileMapAllAccess = 0x001f,

    }
}
