using System;
using System.IO;
using System.IO.Compression;
using System.Text;
using Xunit;

namespace Inflate
{
    public class InflateDecoderTests
    {
        [Fact]
        public void DecodesTheHeaderOfADynamicBlockFedOneByteAtATime()
        {
            StringBuilder text = new StringBuilder();
            for (int i = 0; i < 200; i++)
            {
                text.Append("Line ").Append(i * 7919 % 1000).Append(": the quick brown fox, ").Append(i % 13).Append('\n');
            }
            MemoryStream compressed = new MemoryStream();
            using (DeflateStream deflate = new DeflateStream(compressed, CompressionLevel.Optimal, true))
            {
                deflate.Write(Encoding.ASCII.GetBytes(text.ToString()));
            }
            byte[] data = compressed.ToArray();
            BitReader input = new BitReader();
            int next = 0;
            input.AddInput(data, next++, 1);
            Assert.Equal(2, input.PeekBits(3) >> 1);
            input.DropBits(3);

            InflateDecoder decoder = new InflateDecoder();
            int shortReads = 0;
            while (!decoder.Decode(input))
            {
                shortReads++;
                input.AddInput(data, next++, 1);
            }
            Assert.True(shortReads > 0);

            HuffmanTree litLenTree = decoder.BuildLitLenTree();
            decoder.BuildDistTree();
            StringBuilder literals = new StringBuilder();
            while (literals.Length < 20)
            {
                int symbol = litLenTree.GetSymbol(input);
                if (symbol < 0)
                {
                    input.AddInput(data, next++, 1);
                    continue;
                }
                Assert.True(symbol < 256);
                literals.Append((char)symbol);
            }
            Assert.Equal(text.ToString(0, 20), literals.ToString());
        }

        // Each header has 257 literal/length and one distance length, and a code-length code of
        // four lengths (16, 17, 18, 0).
        [Theory]
        // Code 16, repeat the previous length, as the very first length.
        [InlineData(new byte[] { 0x00, 0x40, 0x80, 0x04 })]
        // Two runs of 138 zeros (code 18), the second past the 258 lengths.
        [InlineData(new byte[] { 0x00, 0x00, 0x90, 0xFC, 0xFF, 0xFF })]
        // A bit pattern that the code-length code, 0 alone with one bit, has no code for.
        [InlineData(new byte[] { 0x00, 0x00, 0x80, 0xFC, 0xFF, 0xFF })]
        public void ThrowsOnBadData(byte[] data)
        {
            BitReader input = new BitReader();
            input.AddInput(data, 0, data.Length);
            Assert.Throws<Exception>(() => new InflateDecoder().Decode(input));
        }
    }
}
