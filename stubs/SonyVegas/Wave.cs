// Part of the video editor's stand-in (stubs/SonyVegas): reads PCM and float WAV media as mono
// samples and writes 16-bit mono renders.
using System;
using System.IO;
using System.Text;

namespace Sony.Vegas
{
    /// <summary>
    /// Reads a RIFF WAVE file chunk by chunk, taking the format, channel count, rate and bit depth
    /// from the fmt chunk, and averages each frame's channels from the data chunk into one float
    /// sample. It writes floats clamped to -1..1 as 16-bit mono PCM. At gives the sample nearest a
    /// time: 0.5 s at 8000 Hz is index 4000.
    /// </summary>
    internal class Wave
    {
        public float[] Samples;
        public int Rate;

        /// <summary>The sample nearest the time; silence outside the file.</summary>
        public float At(double seconds)
        {
            long i = (long)Math.Round(seconds * Rate);
            return (i >= 0 && i < Samples.Length) ? Samples[i] : 0f;
        }

        public static Wave Read(string path)
        {
            using (BinaryReader r = new BinaryReader(File.OpenRead(path)))
            {
                if (Encoding.ASCII.GetString(r.ReadBytes(4)) != "RIFF" || Encoding.ASCII.GetString(r.ReadBytes(8), 4, 4) != "WAVE")
                {
                    throw new InvalidDataException(path + " is not a WAV file");
                }
                int format = 1, channels = 1, bits = 16;
                Wave wave = new Wave();
                while (true)
                {
                    string id = Encoding.ASCII.GetString(r.ReadBytes(4));
                    int size = r.ReadInt32();
                    if (id == "fmt ")
                    {
                        byte[] fmt = r.ReadBytes(size + (size & 1));
                        format = BitConverter.ToInt16(fmt, 0);
                        channels = BitConverter.ToInt16(fmt, 2);
                        wave.Rate = BitConverter.ToInt32(fmt, 4);
                        bits = BitConverter.ToInt16(fmt, 14);
                    }
                    else if (id == "data")
                    {
                        byte[] data = r.ReadBytes(size);
                        int width = bits / 8, frames = data.Length / (width * channels);
                        wave.Samples = new float[frames];
                        for (int f = 0; f < frames; f++)
                        {
                            for (int c = 0; c < channels; c++)
                            {
                                wave.Samples[f] += Sample(data, (f * channels + c) * width, bits, format == 3) / channels;
                            }
                        }
                        return wave;
                    }
                    else
                    {
                        r.ReadBytes(size + (size & 1));
                    }
                }
            }
        }

        private static float Sample(byte[] data, int offset, int bits, bool isFloat)
        {
            if (isFloat)
            {
                return BitConverter.ToSingle(data, offset);
            }
            if (bits == 8)
            {
                return (data[offset] - 128) / 128f;
            }
            long v = 0;
            for (int k = 0; k < bits / 8; k++)
            {
                v |= (long)data[offset + k] << (8 * k);
            }
            v = (v << (64 - bits)) >> (64 - bits);
            return (float)(v / Math.Pow(2, bits - 1));
        }

        public static void Write(string path, float[] samples, int rate)
        {
            using (BinaryWriter w = new BinaryWriter(File.Create(path)))
            {
                w.Write(Encoding.ASCII.GetBytes("RIFF"));
                w.Write(36 + samples.Length * 2);
                w.Write(Encoding.ASCII.GetBytes("WAVEfmt "));
                w.Write(16);
                w.Write((short)1);
                w.Write((short)1);
                w.Write(rate);
                w.Write(rate * 2);
                w.Write((short)2);
                w.Write((short)16);
                w.Write(Encoding.ASCII.GetBytes("data"));
                w.Write(samples.Length * 2);
                foreach (float s in samples)
                {
                    w.Write((short)Math.Round(Math.Max(-1f, Math.Min(1f, s)) * 32767));
                }
            }
        }
    }
}
