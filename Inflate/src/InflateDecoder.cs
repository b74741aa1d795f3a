using System;

namespace Inflate
{
    /// <summary>
    /// Decodes a dynamic block header as a resumable state machine. When bits run short, Decode
    /// returns false and keeps mode and pointer, so the next call with more input continues where
    /// it stopped.
    /// </summary>
    internal class InflateDecoder
    {
        private const int ReadLitLenCount = 0;

        private const int ReadDistCount = 1;

        private const int ReadCodeLenCount = 2;

        private const int ReadCodeLens = 3;

        private const int ReadLens = 4;

        private const int ReadRepeat = 5;

        private static readonly int[] RepeatMin = new int[]
        {
            3,
            3,
            11
        };

        private static readonly int[] RepeatBits = new int[]
        {
            2,
            3,
            7
        };

        private byte[] codeLens;

        private byte[] lens;

        private HuffmanTree codeLenTree;

        private int mode;

        private int litLenCount;

        private int distCount;

        private int codeLenCount;

        private int totalCount;

        private int repeatSymbol;

        private byte lastLen;

        private int pointer;

        private static readonly int[] CodeLenOrder = new int[]
        {
            16, 17, 18, 0, 8, 7, 9, 6, 10, 5, 11, 4, 12, 3, 13, 2, 14, 1, 15
        };

        /// <summary>
        /// Returns true once all totalCount lengths are filled, and false when more input is
        /// needed.
        /// </summary>
        public bool Decode(BitReader input)
        {
            while (true)
            {
                switch (this.mode)
                {
                    case ReadLitLenCount:
                        // Each field is peeked and only dropped once it is complete, so a short
                        // read consumes nothing.
                        this.litLenCount = input.PeekBits(5);
                        if (this.litLenCount < 0)
                        {
                            return false;
                        }
                        // The five bits store the count minus 257, giving 257..288 literal/length
                        // codes.
                        this.litLenCount += 257;
                        input.DropBits(5);
                        this.mode = ReadDistCount;
                        break;

                    case ReadDistCount:
                        this.distCount = input.PeekBits(5);
                        if (this.distCount < 0)
                        {
                            return false;
                        }
                        this.distCount++;
                        input.DropBits(5);
                        this.totalCount = this.litLenCount + this.distCount;
                        this.lens = new byte[this.totalCount];
                        this.mode = ReadCodeLenCount;
                        break;

                    case ReadCodeLenCount:
                        this.codeLenCount = input.PeekBits(4);
                        if (this.codeLenCount < 0)
                        {
                            return false;
                        }
                        // The four bits store the count minus 4, so 4..19 code-length lengths
                        // follow.
                        this.codeLenCount += 4;
                        input.DropBits(4);
                        this.codeLens = new byte[CodeLenOrder.Length];
                        this.pointer = 0;
                        this.mode = ReadCodeLens;
                        break;

                    case ReadCodeLens:
                        while (this.pointer < this.codeLenCount)
                        {
                            int len = input.PeekBits(3);
                            if (len < 0)
                            {
                                return false;
                            }
                            input.DropBits(3);
                            // Lengths arrive in CodeLenOrder, and entries never listed stay zero.
                            this.codeLens[CodeLenOrder[this.pointer]] = (byte)len;
                            this.pointer++;
                        }
                        this.codeLenTree = new HuffmanTree(this.codeLens);
                        this.codeLens = null;
                        this.pointer = 0;
                        this.mode = ReadLens;
                        break;

                    case ReadLens:
                    {
                        int symbol;
                        // Masking with -16 keeps symbols 0..15, which are plain lengths. A
                        // negative result (short input) and the repeat symbols 16..18 leave the
                        // loop.
                        while (((symbol = this.codeLenTree.GetSymbol(input)) & -16) == 0)
                        {
                            // lastLen carries over the literal/distance boundary, because a run
                            // may span both tables.
                            this.lens[this.pointer++] = this.lastLen = (byte)symbol;
                            if (this.pointer == this.totalCount)
                            {
                                return true;
                            }
                        }
                        if (symbol < 0)
                        {
                            return false;
                        }
                        // Symbols 17 and 18 repeat zero. Symbol 16 repeats the previous length, so
                        // it cannot come first.
                        if (symbol >= 17)
                        {
                            this.lastLen = 0;
                        }
                        else if (this.pointer == 0)
                        {
                            throw new Exception();
                        }
                        // Maps 16, 17 and 18 to indexes 0..2 of RepeatMin and RepeatBits. For
                        // example, symbol 18 with extra bits 127 gives 11 + 127 = 138 zeros.
                        this.repeatSymbol = symbol - 16;
                        this.mode = ReadRepeat;
                        break;
                    }

                    case ReadRepeat:
                    {
                        int bits = RepeatBits[this.repeatSymbol];
                        int count = input.PeekBits(bits);
                        if (count < 0)
                        {
                            return false;
                        }
                        input.DropBits(bits);
                        count += RepeatMin[this.repeatSymbol];
                        // A run may not write past the combined length array.
                        if (this.pointer + count > this.totalCount)
                        {
                            throw new Exception();
                        }
                        while (count-- > 0)
                        {
                            this.lens[this.pointer++] = this.lastLen;
                        }
                        if (this.pointer == this.totalCount)
                        {
                            return true;
                        }
                        this.mode = ReadLens;
                        break;
                    }

                    default:
                        continue;
                }
            }
        }

        /// <summary>
        /// Valid only after Decode has returned true. Literal/length lengths come first, then the
        /// distance lengths.
        /// </summary>
        public HuffmanTree BuildLitLenTree()
        {
            byte[] litLenLens = new byte[this.litLenCount];
            Array.Copy(this.lens, 0, litLenLens, 0, this.litLenCount);
            return new HuffmanTree(litLenLens);
        }

        public HuffmanTree BuildDistTree()
        {
            byte[] distLens = new byte[this.distCount];
            Array.Copy(this.lens, this.litLenCount, distLens, 0, this.distCount);
            return new HuffmanTree(distLens);
        }
    }
}
