// Stands in for NAudio.Wasapi's Core Audio API (MMDeviceEnumerator, MMDevice, AudioEndpointVolume, WasapiCapture's default device): named stand-in endpoints kept in memory.
using System;
using System.Collections.Generic;
using System.Linq;

namespace NAudio.CoreAudioApi
{
    /// <summary>
    /// No All member, unlike NAudio's DataFlow.
    /// </summary>
    public enum DataFlow { Render, Capture }

    /// <summary>
    /// Only Active is defined, where NAudio also has Disabled, NotPresent, Unplugged and All; a
    /// mask without Active yields no endpoints.
    /// </summary>
    [Flags]
    public enum DeviceState { Active = 1 }

    public enum Role { Console, Multimedia, Communications }

    /// <summary>
    /// Holds only the master level, while NAudio's data also has Muted and channel levels, so a
    /// mute change arrives looking like an unchanged level.
    /// </summary>
    public class AudioVolumeNotificationData
    {
        public AudioVolumeNotificationData(float masterVolume) { MasterVolume = masterVolume; }

        public float MasterVolume { get; }
    }

    public delegate void AudioEndpointVolumeNotificationDelegate(AudioVolumeNotificationData data);

    /// <summary>Volume and mute of one endpoint, kept in memory; every change is announced.</summary>
    public class AudioEndpointVolume
    {
        private float m_fltLevel = 0.75f;
        private bool m_blnMute;

        public event AudioEndpointVolumeNotificationDelegate OnVolumeNotification;

        public float MasterVolumeLevelScalar
        {
            get { return m_fltLevel; }
            set
            {
                if (value < 0f || value > 1f) throw new ArgumentOutOfRangeException(nameof(value));
                if (value == m_fltLevel) return;
                m_fltLevel = value;
                OnVolumeNotification?.Invoke(new AudioVolumeNotificationData(m_fltLevel));
            }
        }

        public bool Mute
        {
            get { return m_blnMute; }
            set
            {
                if (value == m_blnMute) return;
                m_blnMute = value;
                OnVolumeNotification?.Invoke(new AudioVolumeNotificationData(m_fltLevel));
            }
        }
    }

    public class MMDevice : IDisposable
    {
        internal MMDevice(string id, DataFlow flow, string name, string deviceName)
        {
            ID = id; DataFlow = flow; FriendlyName = name; DeviceFriendlyName = deviceName;
        }

        public string ID { get; }
        internal DataFlow DataFlow { get; }
        public string FriendlyName { get; }
        public string DeviceFriendlyName { get; }
        public AudioEndpointVolume AudioEndpointVolume { get; } = new AudioEndpointVolume();

        public override string ToString() => FriendlyName;

        // The endpoint outlives any one reference to it.
        public void Dispose() { }
    }

    /// <summary>The stand-in machine: two microphones, two outputs, and the default per role.</summary>
    internal static class StandInEndpoints
    {
        internal static readonly List<MMDevice> All = new List<MMDevice>
        {
            new MMDevice("{0.0.1.00000000}.{5a1d0c01-0000-4000-8000-000000000001}", DataFlow.Capture, "Microphone (Stand-in Audio)", "Stand-in Audio"),
            new MMDevice("{0.0.1.00000000}.{5a1d0c01-0000-4000-8000-000000000002}", DataFlow.Capture, "Headset Microphone (2- Sennheiser Stand-in Headset)", "2- Sennheiser Stand-in Headset"),
            new MMDevice("{0.0.0.00000000}.{5a1d0c01-0000-4000-8000-000000000003}", DataFlow.Render, "Speakers (Stand-in Audio)", "Stand-in Audio"),
            new MMDevice("{0.0.0.00000000}.{5a1d0c01-0000-4000-8000-000000000004}", DataFlow.Render, "Headset Earphone (2- Sennheiser Stand-in Headset)", "2- Sennheiser Stand-in Headset"),
        };

        private static readonly Dictionary<string, MMDevice> s_dicDefault = new Dictionary<string, MMDevice>();

        internal static List<MMDevice> Of(DataFlow flow) => All.Where(d => d.DataFlow == flow).ToList();

        internal static MMDevice GetDefault(DataFlow flow, Role role)
        {
            lock (s_dicDefault)
            {
                MMDevice device;
                if (s_dicDefault.TryGetValue(flow + "/" + role, out device)) return device;
            }
            MMDevice first = Of(flow).FirstOrDefault();
            // Where Windows reports a missing endpoint through a COMException, this stub throws
            // InvalidOperationException.
            if (first == null) throw new InvalidOperationException("No " + flow + " endpoint (element not found)");
            return first;
        }

        internal static void SetDefault(string id, Role role)
        {
            MMDevice device = Get(id);
            lock (s_dicDefault) { s_dicDefault[device.DataFlow + "/" + role] = device; }
        }

        internal static MMDevice Get(string id)
        {
            MMDevice device = All.FirstOrDefault(d => d.ID == id);
            if (device == null) throw new ArgumentException("No endpoint with ID " + id + " (element not found)");
            return device;
        }
    }

    public class MMDeviceEnumerator : IDisposable
    {
        public MMDevice GetDefaultAudioEndpoint(DataFlow dataFlow, Role role) => StandInEndpoints.GetDefault(dataFlow, role);

        public IEnumerable<MMDevice> EnumerateAudioEndPoints(DataFlow dataFlow, DeviceState dwStateMask) =>
            (dwStateMask & DeviceState.Active) != 0 ? StandInEndpoints.Of(dataFlow) : new List<MMDevice>();

        public MMDevice GetDevice(string id) => StandInEndpoints.Get(id);

        public void Dispose() { }
    }

    /// <summary>
    /// Static here, so it cannot record as NAudio's WasapiCapture class does.
    /// </summary>
    public static class WasapiCapture
    {
        public static MMDevice GetDefaultCaptureDevice() => StandInEndpoints.GetDefault(DataFlow.Capture, Role.Console);
    }
}
