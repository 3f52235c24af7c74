// Stands in for the maker's playback equalizer provider: EqualizerSampleProvider, four peaking bands (NAudio.Dsp.BiQuadFilter) set by UpdateBand.
using NAudio.Dsp;
using NAudio.Wave;

namespace RALDEREN
{
    public class EqualizerSampleProvider : ISampleProvider
    {
        private static readonly float[] s_frequencies = { 100, 400, 2000, 3500 };
        private const float Bandwidth = 0.8f;
        private readonly ISampleProvider m_source;
        private readonly int m_channels;
        private readonly float[] m_gains = new float[4];
        private readonly BiQuadFilter[,] m_filters;
        private bool m_changed = true;

        public EqualizerSampleProvider(ISampleProvider sourceProvider)
        {
            m_source = sourceProvider;
            m_channels = sourceProvider.WaveFormat.Channels;
            m_filters = new BiQuadFilter[m_channels, s_frequencies.Length];
        }

        public WaveFormat WaveFormat => m_source.WaveFormat;

        /// <summary>Sets the gain in dB of band 1 (low) to 4 (high).</summary>
        public void UpdateBand(int band, float gain)
        {
            m_gains[band - 1] = gain;
            m_changed = true;
        }

        public int Read(float[] buffer, int offset, int count)
        {
            int read = m_source.Read(buffer, offset, count);
            if (m_changed) CreateFilters();
            for (int n = 0; n < read; n++)
            {
                int ch = n % m_channels;
                for (int b = 0; b < s_frequencies.Length; b++)
                    buffer[offset + n] = m_filters[ch, b].Transform(buffer[offset + n]);
            }
            return read;
        }

        private void CreateFilters()
        {
            float rate = m_source.WaveFormat.SampleRate;
            for (int b = 0; b < s_frequencies.Length; b++)
            {
                // A band above the range the rate can carry is kept just under half the rate.
                float frequency = System.Math.Min(s_frequencies[b], rate * 0.45f);
                for (int ch = 0; ch < m_channels; ch++)
                {
                    if (m_filters[ch, b] == null)
                        m_filters[ch, b] = BiQuadFilter.PeakingEQ(rate, frequency, Bandwidth, m_gains[b]);
                    else
                        m_filters[ch, b].SetPeakingEq(rate, frequency, Bandwidth, m_gains[b]);
                }
            }
            m_changed = false;
        }
    }
}
