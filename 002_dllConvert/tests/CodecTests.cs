/*
 * Tests for the codec's decoding, colour conversion and encoding: each test builds a zeroed CJpeg
 * and fills its input buffers, tables, sizes and quantizers directly by byte offset, then calls
 * Module1's entry points and checks the resulting samples or bytes. The last test encodes an
 * image, then resets the read state and decodes the same stream back, so the encoder and decoder
 * are checked against each other.
 */
using System;
using Xunit;

// The codec keeps static state (Module1.bitBuffer), so its tests share one class and run in turn.
public unsafe class CodecTests
{
    // A zeroed CJpeg from the module's own operator new, as the loader would get it.
    static CJpeg* NewJpeg()
    {
        var t = (CJpeg*)Module1.@new((uint)sizeof(CJpeg));
        Module1.memset(t, 0, (uint)sizeof(CJpeg));
        return t;
    }

    static int* Field(CJpeg* t, int offset) => (int*)((byte*)t + offset);

    static byte* NewBuffer(uint size, CJpeg* t, int offset)
    {
        // Stores the buffer's address as a 32-bit int in the given CJpeg field, where the codec
        // will look for it, and returns it so the test can fill it.
        var buffer = (byte*)Module1.@new(size);
        *Field(t, offset) = (int)buffer;
        return buffer;
    }

    // Huffman table Th as a DHT segment lists it: counts of lengths 1-16, then symbols.
    static void SetHuffman(CJpeg* t, int Th, byte[] counts, byte[] symbols)
    {
        // Each table takes 272 bytes (16 counts plus 256 symbols), and the index is class times
        // four plus the low two id bits; Th 16, for example, lands at 312 + 4 * 272 = 1400.
        byte* table = (byte*)t + 312 + ((Th >> 4) * 4 + (Th & 3)) * 272;
        for (int i = 0; i < counts.Length; i++) table[i] = counts[i];
        for (int i = 0; i < symbols.Length; i++) table[16 + i] = symbols[i];
    }

    static short Block(CJpeg* t, int index) => ((short*)((byte*)t + 4536))[index];

    [Fact]
    public void DecodesBlocksWithPredictionDequantizationAndStuffedBytes()
    {
        var t = NewJpeg();
        // Bits 0|10000|0 give DC category 5 with value 16, then EOB; then 0|00111 gives DC -24
        // (leading 0: 7 - 31), 10 gives run 0 size 9, whose bits 1 plus 0xFF read 511, and 0 of
        // 0x7F ends the block.
        byte[] stream = { 0x40, 0x3D, 0xFF, 0x00, 0x7F };
        var data = NewBuffer((uint)stream.Length, t, 0);
        for (int i = 0; i < stream.Length; i++) data[i] = stream[i];
        byte* quant = (byte*)t + 56;
        for (int i = 0; i < 64; i++) quant[i] = 1;
        quant[0] = 8;
        quant[1] = 3;
        SetHuffman(t, 0, new byte[] { 1 }, new byte[] { 5 });               // DC: "0" = category 5
        SetHuffman(t, 16, new byte[] { 1, 1 }, new byte[] { 0x00, 0x09 });  // AC: "0" = EOB, "10" = run 0 size 9

        // DC +16 and EOB: a flat block of 16 * 8 / 8 + 128.
        Module1.DecodeBlock(t, 0);
        for (int i = 0; i < 64; i++) Assert.Equal(144, Block(t, i));

        // DC -24 (so 16 - 24 = -8 with prediction), AC 511 * 3 at zigzag 1 (row 0, column 1).
        Module1.DecodeBlock(t, 0);
        for (int y = 0; y < 8; y++)
            for (int x = 0; x < 8; x++)
            {
                // The DC term gives -8 * 8 / 8 = -8, and the zigzag 1 coefficient 1533 varies only
                // along x.
                double pixel = -8 + 1533 * Math.Sqrt(0.125) * 0.5 * Math.Cos((2 * x + 1) * Math.PI / 16) + 128;
                Assert.Equal(Math.Max(0, Math.Min(255, Math.Round(pixel))), Block(t, y * 8 + x));
            }
        // Field 4 ends at 5, the stream's full length, so the stuffed zero after 0xFF was read
        // past.
        Assert.Equal(5, *Field(t, 4));
    }

    [Fact]
    public void ConvertsYCbCrToBottomUpBgrCutToTheImage()
    {
        var t = NewJpeg();
        *Field(t, 8) = 10;
        *Field(t, 12) = 6;
        *(ushort*)Field(t, 4666) = 16;
        *(ushort*)Field(t, 4664) = 8;
        *((byte*)t + 4682) = 3;
        // The planes are the padded 16 x 8 size while the image is 10 x 6, so the conversion must
        // drop the padding.
        var pixels = NewBuffer(16 * 8 * 3, t, 44);
        for (int i = 0; i < 16 * 8; i++)
        {
            pixels[i * 3] = (byte)i;
            pixels[i * 3 + 1] = 128;
            pixels[i * 3 + 2] = 128;
        }
        pixels[0] = 200;
        pixels[2] = 255; // Cr: red clamped to 255

        Module1.ConvertToBgr(t);

        Assert.Equal(10, Module1.GetWidth(t));
        Assert.Equal(6, Module1.GetHeight(t));
        byte* bgr = (byte*)*Field(t, 44);
        for (int row = 0; row < 6; row++)
            for (int col = 0; col < 10; col++)
                if (row + col > 0)
                    for (int c = 0; c < 3; c++)
                        Assert.Equal(row * 16 + col, bgr[(5 - row) * 32 + col * 3 + c]);
        // Red 200 + 1.402 * 127 is clamped to 255 and green 200 - 0.714 * 127 gives 109, stored
        // blue, green, red.
        Assert.Equal(new byte[] { 200, 109, 255 }, new[] { bgr[5 * 32], bgr[5 * 32 + 1], bgr[5 * 32 + 2] });
    }

    [Fact]
    public void ConvertsOneComponentToGrey()
    {
        var t = NewJpeg();
        *Field(t, 8) = 8;
        *Field(t, 12) = 2;
        *(ushort*)Field(t, 4666) = 8;
        *(ushort*)Field(t, 4664) = 2;
        *((byte*)t + 4682) = 1;
        var pixels = NewBuffer(8 * 2 * 3, t, 44);
        for (int i = 0; i < 16; i++) pixels[i] = (byte)(10 * i);

        Module1.ConvertToBgr(t);

        byte* bgr = (byte*)*Field(t, 44);
        for (int i = 0; i < 16; i++)
            for (int c = 0; c < 3; c++)
                Assert.Equal(10 * i, bgr[(1 - i / 8) * 24 + i % 8 * 3 + c]);
    }

    [Fact]
    public void EncodedPictureDecodesBackToItsSamples()
    {
        var t = NewJpeg();
        var stream = NewBuffer(4096, t, 0);
        var y = (short*)NewBuffer(16 * 8 * 2, t, 24);
        var cb = (short*)NewBuffer(8 * 8 * 2, t, 28);
        var cr = (short*)NewBuffer(8 * 8 * 2, t, 32);
        for (int row = 0; row < 8; row++)
            for (int col = 0; col < 16; col++)
            {
                // The right block is a single highest-frequency cosine, so nearly all its energy
                // lies in the last AC coefficient.
                y[row * 16 + col] = (short)(col < 8 ? 30 + 8 * col + 4 * row + (col * row) % 7 * 9
                    : 128 + Math.Round(60 * Math.Cos((2 * col + 1) * 7 * Math.PI / 16) * Math.Cos((2 * row + 1) * 7 * Math.PI / 16)));
                if (col < 8)
                {
                    cb[row * 8 + col] = (short)(100 + 3 * col + 4 * row);
                    cr[row * 8 + col] = (short)(200 - 5 * col - 2 * row + (row == col ? 40 : 0));
                }
            }
        byte* quant = (byte*)t + 56;
        for (int i = 0; i < 128; i++) quant[i] = 1;
        var dcSymbols = new byte[12];
        var acSymbols = new byte[256];
        for (int i = 0; i < 256; i++) acSymbols[i] = (byte)(255 - i); // EOB: 111111110
        for (int i = 0; i < 12; i++) dcSymbols[i] = (byte)i;
        for (int comp = 0; comp < 2; comp++)
        {
            // All twelve DC symbols get 4-bit codes; on the AC side 255 codes have 8 bits and
            // symbol 0 alone gets the 9-bit one.
            SetHuffman(t, comp, new byte[] { 0, 0, 0, 12 }, dcSymbols);
            SetHuffman(t, 16 + comp, new byte[] { 0, 0, 0, 0, 0, 0, 0, 255, 1 }, acSymbols);
        }

        // The loop pads the last partial byte with 1 bits until field 20 reaches zero.
        Module1.EncodeImage(t, 16, 8, 0);
        while (*Field(t, 20) != 0) Module1.WriteBit(t, 1);

        *Field(t, 4) = 0;
        *(long*)((byte*)t + 4696) = 0;
        byte* bytes = (byte*)t;
        for (int n = 1; n < 3; n++) bytes[4678 + n] = bytes[4686 + n] = bytes[4689 + n] = 1; // Cb, Cr: tables 1
        for (int b = 0; b < 4; b++) // Y, Y, Cb, Cr as EncodeImage wrote them
        {
            short* plane = b < 2 ? y + 8 * b : b == 2 ? cb : cr;
            int width = b < 2 ? 16 : 8;
            // Blocks 0 and 1 both use component 0, blocks 2 and 3 use components 1 and 2; the
            // range of ±2 allows for rounding.
            Module1.DecodeBlock(t, Math.Max(0, b - 1));
            for (int i = 0; i < 64; i++)
                Assert.InRange(Block(t, i) - plane[i / 8 * width + i % 8], -2, 2);
        }
    }
}
