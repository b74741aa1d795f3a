using System;

namespace Inflate
{
    /// <summary>
    /// The canonical Huffman code of RFC 1951 section 3.2.2, built from one code length per symbol,
    /// where 0 means the symbol is unused.
    /// </summary>
    internal class HuffmanTree
    {
        private const int MaxBits = 15;

        // How many codes have each length.
        private readonly int[] counts = new int[MaxBits + 1];

        // The used symbols, shortest codes first and by symbol within a length, which is the order
        // of their codes.
        private readonly int[] symbols;

        public HuffmanTree(byte[] lengths)
        {
            foreach (byte length in lengths)
            {
                this.counts[length]++;
            }
            int[] offsets = new int[MaxBits + 1];
            for (int length = 1; length < MaxBits; length++)
            {
                offsets[length + 1] = offsets[length] + this.counts[length];
            }
            this.symbols = new int[lengths.Length];
            for (int symbol = 0; symbol < lengths.Length; symbol++)
            {
                if (lengths[symbol] != 0)
                {
                    this.symbols[offsets[lengths[symbol]]++] = symbol;
                }
            }
        }

        /// <summary>
        /// Decodes one symbol and drops its bits. Returns -1 and consumes nothing while the input is
        /// too short for the next code.
        /// </summary>
        public int GetSymbol(BitReader input)
        {
            // Codes are packed first bit highest, so the code is built up one bit at a time. first is
            // the lowest code of the current length and index the position of its symbol.
            int code = 0;
            int first = 0;
            int index = 0;
            for (int length = 1; length <= MaxBits; length++)
            {
                int bits = input.PeekBits(length);
                if (bits < 0)
                {
                    return -1;
                }
                code |= bits >> (length - 1);
                if (code - first < this.counts[length])
                {
                    input.DropBits(length);
                    return this.symbols[index + code - first];
                }
                index += this.counts[length];
                first = (first + this.counts[length]) << 1;
                code <<= 1;
            }
            throw new Exception();
        }
    }
}
