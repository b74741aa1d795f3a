/*
 * Reads the file named by the first argument as raw DEFLATE and hands it to BitReader one byte at
 * a time, adding a byte only when a read comes up short. It checks the three block-header bits,
 * then calls InflateDecoder.Decode until it returns true. It builds the literal/length tree from
 * the decoder and prints the literals that follow. It stops at the first symbol above 255 or at
 * the end of the data.
 */
using System;
using System.IO;
using System.Text;

namespace Inflate
{
    /// <summary>
    /// Does the inflater's part around InflateDecoder: feeds a raw DEFLATE file a byte at a time,
    /// decodes the first block's dynamic header and prints the literals that follow it.
    /// </summary>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            byte[] data = File.ReadAllBytes(args[0]);
            BitReader input = new BitReader();
            int next = 0;
            if (data.Length > 0)
            {
                // An empty file feeds nothing, so PeekBits returns -1 and the first error is
                // printed.
                input.AddInput(data, next++, 1);
            }
            int header = input.PeekBits(3);
            if (header < 0)
            {
                Console.WriteLine("The stream ends inside the block header.");
                return 1;
            }
            input.DropBits(3);
            // BFINAL is the lowest bit and BTYPE the next two, so for a header of 5 (binary 101)
            // the shift leaves 2, which means a dynamic block.
            if (header >> 1 != 2)
            {
                Console.WriteLine("The first block is not dynamic: BTYPE is " + (header >> 1) + ".");
                return 1;
            }
            InflateDecoder decoder = new InflateDecoder();
            StringBuilder literals = new StringBuilder();
            try
            {
                while (!decoder.Decode(input))
                {
                    if (next == data.Length)
                    {
                        Console.WriteLine("The stream ends inside the block header.");
                        return 1;
                    }
                    input.AddInput(data, next++, 1);
                }
                HuffmanTree litLenTree = decoder.BuildLitLenTree();
                while (true)
                {
                    int symbol = litLenTree.GetSymbol(input);
                    // -1 means the code is not complete yet, so one more byte is fed and the same
                    // symbol is tried again. Symbol 256 ends the block and higher symbols are
                    // lengths, which this loop does not decode.
                    if (symbol < 0 && next < data.Length)
                    {
                        input.AddInput(data, next++, 1);
                    }
                    else if (symbol < 0 || symbol > 255)
                    {
                        break;
                    }
                    else
                    {
                        literals.Append((char)symbol);
                    }
                }
            }
            catch (Exception)
            {
                Console.WriteLine("The decoder found bad data.");
                return 1;
            }
            Console.WriteLine(literals.ToString());
            return 0;
        }
    }
}
