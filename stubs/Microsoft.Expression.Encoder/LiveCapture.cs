// Stand-in for Microsoft Expression Encoder's live capture (Devices and Live namespaces): this machine has no capture devices, so FindDevices finds none and a device source cannot be activated.
using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Runtime.InteropServices;
using Microsoft.Expression.Encoder.Devices;

namespace Microsoft.Expression.Encoder.Devices
{
    public enum EncoderDeviceType
    {
        Video,
        Audio
    }

    /// <summary>A capture device by name and kind.</summary>
    public class EncoderDevice
    {
        public EncoderDevice(string name, EncoderDeviceType category)
        {
            Name = name;
            Category = category;
        }

        public string Name { get; }
        public EncoderDeviceType Category { get; }
    }

    public static class EncoderDevices
    {
        /// <summary>The capture devices of the kind asked for; the stand-in has access to none.</summary>
        public static Collection<EncoderDevice> FindDevices(EncoderDeviceType category) => new Collection<EncoderDevice>();
    }
}

namespace Microsoft.Expression.Encoder.Live
{
    /// <summary>Where a device source draws its preview (a window handle).</summary>
    public class PreviewWindow
    {
        public PreviewWindow(HandleRef handle) { Handle = handle; }
        public HandleRef Handle { get; }
    }

    /// <summary>What a device source delivers.</summary>
    public class SourceProperties
    {
        public SourceProperties(Size size, double frameRate)
        {
            Size = size;
            FrameRate = frameRate;
        }

        public Size Size { get; }
        public double FrameRate { get; }
    }

    /// <summary>A video (and audio) device added to a live job.</summary>
    public class LiveDeviceSource
    {
        private Size _size = new Size(640, 480);
        private double _frameRate = 15;

        internal LiveDeviceSource(EncoderDevice video, EncoderDevice audio)
        {
            VideoDevice = video;
            AudioDevice = audio;
        }

        public EncoderDevice VideoDevice { get; }
        public EncoderDevice AudioDevice { get; }
        public PreviewWindow PreviewWindow { get; set; }

        /// <summary>Chooses the format nearest the size and frame rate asked for.</summary>
        public void PickBestVideoFormat(Size size, double frameRate)
        {
            _size = size;
            _frameRate = frameRate;
        }

        public SourceProperties SourcePropertiesSnapshot() => new SourceProperties(_size, _frameRate);
    }

    public class VideoProfile
    {
        public Size Size { get; set; }
    }

    public class OutputFormat
    {
        public VideoProfile VideoProfile { get; } = new VideoProfile();
    }

    /// <summary>A live capture job over device sources.</summary>
    public class LiveJob : IDisposable
    {
        private readonly Collection<LiveDeviceSource> _sources = new Collection<LiveDeviceSource>();

        public OutputFormat OutputFormat { get; } = new OutputFormat();
        public Collection<LiveDeviceSource> DeviceSources => _sources;
        public LiveDeviceSource ActiveSource { get; private set; }
        public bool IsEncoding { get; private set; }

        public LiveDeviceSource AddDeviceSource(EncoderDevice video, EncoderDevice audio)
        {
            var source = new LiveDeviceSource(video, audio);
            _sources.Add(source);
            return source;
        }

        public void RemoveDeviceSource(LiveDeviceSource source)
        {
            _sources.Remove(source);
            if (ReferenceEquals(ActiveSource, source)) ActiveSource = null;
        }

        /// <summary>Starts the source's preview; no capture device can be opened by the stand-in.</summary>
        public void ActivateSource(LiveDeviceSource source)
        {
            if (!_sources.Contains(source)) throw new ArgumentException("The source does not belong to this job.", nameof(source));
            throw new InvalidOperationException("No video capture device can be opened: live capture is not available in this build.");
        }

        public void StopEncoding() => IsEncoding = false;

        public void Dispose()
        {
            StopEncoding();
            _sources.Clear();
            ActiveSource = null;
        }
    }
}
