// Stand-in for Expression Encoder: device discovery finds no devices here; a job keeps the
// sources and output size it is given and encodes nothing.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Runtime.InteropServices;

namespace Microsoft.Expression.Encoder.Devices
{
    public enum EncoderDeviceType
    {
        Video,
        Audio
    }

    public class EncoderDevice
    {
        public string Name { get; internal set; }
    }

    public static class EncoderDevices
    {
        public static Collection<EncoderDevice> FindDevices(EncoderDeviceType type)
        {
            return new Collection<EncoderDevice>();
        }
    }
}

namespace Microsoft.Expression.Encoder.Live
{
    using Microsoft.Expression.Encoder.Devices;

    public class PreviewWindow
    {
        public PreviewWindow(HandleRef windowHandle)
        {
        }
    }

    public class SourceProperties
    {
        public Size Size { get; set; }
    }

    public class LiveDeviceSource
    {
        private readonly SourceProperties _properties = new SourceProperties();

        public PreviewWindow PreviewWindow { get; set; }

        public void PickBestVideoFormat(Size size, long frameRate)
        {
            _properties.Size = size;
        }

        public SourceProperties SourcePropertiesSnapshot()
        {
            return new SourceProperties { Size = _properties.Size };
        }
    }

    public class VideoProfile
    {
        public Size Size { get; set; }
    }

    public class OutputFormat
    {
        private readonly VideoProfile _videoProfile = new VideoProfile();

        public VideoProfile VideoProfile
        {
            get { return _videoProfile; }
        }
    }

    public class LiveJob : IDisposable
    {
        private readonly List<LiveDeviceSource> _sources = new List<LiveDeviceSource>();
        private readonly OutputFormat _outputFormat = new OutputFormat();

        public OutputFormat OutputFormat
        {
            get { return _outputFormat; }
        }

        public LiveDeviceSource AddDeviceSource(EncoderDevice video, EncoderDevice audio)
        {
            LiveDeviceSource source = new LiveDeviceSource();
            _sources.Add(source);
            return source;
        }

        public void RemoveDeviceSource(LiveDeviceSource source)
        {
            _sources.Remove(source);
        }

        public void ActivateSource(LiveDeviceSource source)
        {
        }

        public void StopEncoding()
        {
        }

        public void Dispose()
        {
            _sources.Clear();
        }
    }
}
