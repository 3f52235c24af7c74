// Stands in for the maker's sample aggregator behind clsRaldeRen.VolumeAggregator: SampleAggregator with MaxSampleEventArgs and FftEventArgs (FFT by NAudio.Dsp).
using System;
using NAudio.Dsp;

namespace RALDEREN
{
    /// <summary>
    /// Takes samples one by one: every NotificationCount samples it reports the highest and lowest
    /// seen (MaximumCalculated); while FftCalculated has listeners, every fftLength samples it
    /// reports their spectrum (Hamming window).
    /// </summary>
    public class SampleAggregator
    {
        private readonly Complex[] m_fftBuffer;
        private readonly int m_fftM;
        private int m_fftPos;
        private float m_max;
        private float m_min;
        private int m_count;

        public SampleAggregator(int fftLength = 1024)
        {
            m_fftM = (int)Math.Log(fftLength, 2.0);
            m_fftBuffer = new Complex[1 << m_fftM];
        }

        public event EventHandler<MaxSampleEventArgs> MaximumCalculated;
        public event EventHandler<FftEventArgs> FftCalculated;

        public int NotificationCount { get; set; }

        public void Add(float value)
        {
            EventHandler<FftEventArgs> fft = FftCalculated;
            if (fft != null)
            {
                m_fftBuffer[m_fftPos].X = (float)(value * FastFourierTransform.HammingWindow(m_fftPos, m_fftBuffer.Length));
                m_fftBuffer[m_fftPos].Y = 0;
                if (++m_fftPos >= m_fftBuffer.Length)
                {
                    m_fftPos = 0;
                    FastFourierTransform.FFT(true, m_fftM, m_fftBuffer);
                    fft(this, new FftEventArgs(m_fftBuffer));
                }
            }

            m_max = Math.Max(m_max, value);
            m_min = Math.Min(m_min, value);
            if (++m_count >= NotificationCount && NotificationCount > 0)
            {
                MaximumCalculated?.Invoke(this, new MaxSampleEventArgs(m_min, m_max));
                m_count = 0;
                m_max = m_min = 0;
            }
        }
    }

    public class MaxSampleEventArgs : EventArgs
    {
        public MaxSampleEventArgs(float minValue, float maxValue)
        {
            MaxSample = maxValue;
            MinSample = minValue;
        }

        public float MaxSample { get; private set; }
        public float MinSample { get; private set; }
    }

    public class FftEventArgs : EventArgs
    {
        public FftEventArgs(Complex[] result)
        {
            Result = result;
        }

        public Complex[] Result { get; private set; }
    }
}
