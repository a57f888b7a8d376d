/*
 * Defines the fixed sizes, marker bytes and record layouts used to write the table, and maps
 * Windows code page numbers to the byte the header stores for each code page.
 */
using System.Collections.Generic;
using System;
namespace ReadDeli
{
    public class Declarations
    {
        protected const int SIZEOFHEADER = 32, SIZEOFFIELD = 32, SIZEOFDBC = 264;
        protected const int MAXFNAME = 10, MAXCHARFIELDLEN = 254;
        protected const int MEMOLEN = 4;
        protected const byte FTFOXPRO = 0x30, HEADERTERMINATOR = 0x0D, ENDOFDBF = 0x1A;
        protected const byte MEMOFLAG = 2;

        protected const int MAXFIELDCNT = 255;
        /// <summary>
        /// WriteHeader reads this map with the indexer, so a code page that is not listed here
        /// throws KeyNotFoundException.
        /// </summary>
        protected Dictionary<ushort, byte> CodePages = new Dictionary<ushort, byte>
      {{437,0x01},{620,0x69},{737,0x6A},{850,0x02},{852,0x64},{857,0x6B},{861,0x67},
      {865,0x66},{866,0x65},{874,0x7C},{895,0x68},{932,0x7B},{936,0x7A},{949,0x79},
      {950,0x78},{1250,0xC8},{1251,0xC9},{1252,0x03},{1253,0xCB},{1254,0xCA},{1255,0x7D},
      {1256,0x7E},{10000,0x04},{10006,0x98},{10007,0x96},{10029,0x97}};

        protected struct FieldInfo
        {
            public string Name;
            public char Type;
            /// <summary>
            /// This is the field's offset inside a record. Offsets start at 1 because byte 0 of
            /// every record stays a space.
            /// </summary>
            public int Displacement;
            public int Length;
        };
        protected struct HeaderInfo
        {
            public int NumRecords;
            public int PosFirstRecord;
            public int LengthRecord;
            public byte Flags;
            public byte CodePage;
        };    }
}
