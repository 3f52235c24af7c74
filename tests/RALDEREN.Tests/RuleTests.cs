using System;
using System.IO;
using NAudio.Wave;
using Xunit;

namespace RALDEREN.Tests
{
    /// <summary>The rules the file jobs rest on.</summary>
    public class RuleTests
    {
        [Fact]
        public void ULaw_Halves_Pcm_And_Restores_It_Closely()
        {
            short[] samples = { 0, 1000, -1000, 12000, -32000 };
            byte[] pcm = new byte[samples.Length * 2];
            Buffer.BlockCopy(samples, 0, pcm, 0, pcm.Length);
            byte[] ulaw = Globals.uLawCodec.Encode(pcm, 0, pcm.Length);
            Assert.Equal(samples.Length, ulaw.Length);
            byte[] back = Globals.uLawCodec.Decode(ulaw, 0, ulaw.Length);
            for (int n = 0; n < samples.Length; n++)
            {
                Assert.InRange(BitConverter.ToInt16(back, n * 2), samples[n] - Math.Abs(samples[n] / 16) - 8, samples[n] + Math.Abs(samples[n] / 16) + 8);
            }
        }

        [Fact]
        public void Cue_Sounds_Are_Short_16k_Pcm_Tones()
        {
            foreach (byte[] cue in new[] { Properties.Resources.nextfield, Properties.Resources.nextcheck, Properties.Resources.prevcheck, Properties.Resources.prevfield })
            {
                Assert.Equal(150, cue.Length / 32);   // milliseconds at 32 bytes per ms
                Assert.Contains(cue, b => b != 0);
            }
        }

        [Fact]
        public void SetPosition_And_Seek_Move_By_Bytes_And_Seconds_Within_The_Stream()
        {
            RawSourceWaveStream s = new RawSourceWaveStream(new MemoryStream(new byte[64000]), new WaveFormat(16000, 16, 1));
            s.SetPosition(32001);
            Assert.Equal(32000, s.Position);
            s.Seek(-0.5);
            Assert.Equal(16000, s.Position);
            s.Seek(10.0);
            Assert.Equal(64000, s.Position);
            s.SetPosition(-5);
            Assert.Equal(0, s.Position);
        }

        [Fact]
        public void Remote_Decode_Is_Refused_While_Stopped()
        {
            clsRaldeRen r = new clsRaldeRen(Audio.Logger);
            byte[] pcm = new byte[64000];
            for (int n = 0; n < pcm.Length / 2; n++) BitConverter.GetBytes((short)(8000 * Math.Sin(n * 0.2))).CopyTo(pcm, n * 2);
            byte[] ogg = r.EncodeOggBuffer(pcm, pcm.Length);
            r.DeviceAudioState = Globals.AudioState.Stopped;
            Assert.Null(r.DecodeOGGBuffer(ogg, ogg.Length));
            r.DecodeOGGBufferDone();
            r.DeviceAudioState = Globals.AudioState.Recording;
            Assert.NotNull(r.DecodeOGGBuffer(ogg, ogg.Length));
        }
    }
}
