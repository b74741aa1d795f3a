using System;

namespace Inflate
{
    /// <summary>
    /// Holds the input not yet consumed and reads it bit by bit, the first bit of each byte lowest,
    /// as DEFLATE packs them.
    /// </summary>
    internal class BitReader
    {
        private byte[] buffer = new byte[0];

        private int bitPosition;

        /// <summary>
        /// Appends count bytes of data from offset. Bits not yet dropped are kept.
        /// </summary>
        public void AddInput(byte[] data, int offset, int count)
        {
            int kept = this.buffer.Length - (this.bitPosition >> 3);
            byte[] joined = new byte[kept + count];
            Array.Copy(this.buffer, this.buffer.Length - kept, joined, 0, kept);
            Array.Copy(data, offset, joined, kept, count);
            this.buffer = joined;
            this.bitPosition &= 7;
        }

        /// <summary>
        /// Returns the next n bits, the first one lowest, or -1 while fewer than n are held. Consumes
        /// nothing.
        /// </summary>
        public int PeekBits(int n)
        {
            if (this.buffer.Length * 8 - this.bitPosition < n)
            {
                return -1;
            }
            int value = 0;
            for (int i = 0; i < n; i++)
            {
                int bit = this.bitPosition + i;
                value |= ((this.buffer[bit >> 3] >> (bit & 7)) & 1) << i;
            }
            return value;
        }

        public void DropBits(int n)
        {
            this.bitPosition += n;
        }
    }
}
