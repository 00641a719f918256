// Stand-in for Telerik UI for WPF's image editor (RadImageEditorUI / RadImageEditor) with the
// members Aurora's ImageEditorUI, SaveImageOverrideCommand and OpenImageOverrideCommand call, on
// WPF's own imaging: a RadBitmap wraps a BitmapSource, format providers use WPF's encoders, the
// editor shows the image, keeps its history event and runs a crop tool as a centred crop.
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Telerik.Windows.Media.Imaging;
using Telerik.Windows.Media.Imaging.FormatProviders;
using Telerik.Windows.Media.Imaging.Tools;

namespace Telerik.Windows.Media.Imaging
{
    public class RadBitmap
    {
        public RadBitmap(BitmapSource source)
        {
            Bitmap = source;
        }

        public RadBitmap(RadBitmap other) : this(other.Bitmap) { }

        public BitmapSource Bitmap { get; private set; }

        public int Width { get { return Bitmap.PixelWidth; } }

        public int Height { get { return Bitmap.PixelHeight; } }
    }

    public class ImageHistory
    {
        public event EventHandler CurrentImageChanged;

        internal void OnCurrentImageChanged(object sender)
        {
            CurrentImageChanged?.Invoke(sender, EventArgs.Empty);
        }
    }
}

namespace Telerik.Windows.Media.Imaging.ImageEditorCommands
{
    public class CommandErrorEventArgs : EventArgs
    {
        public CommandErrorEventArgs(Exception error) { Error = error; }

        public Exception Error { get; private set; }

        public bool Handled { get; set; }
    }

    public abstract class ImageEditorCommandBase : ICommand
    {
        protected ImageEditorCommandBase(Telerik.Windows.Controls.RadImageEditor owner) { Owner = owner; }

        public Telerik.Windows.Controls.RadImageEditor Owner { get; private set; }

        public event EventHandler CanExecuteChanged { add { } remove { } }

        public bool CanExecute(object parameter) { return Owner != null; }

        public void Execute(object parameter) { ExecuteOverride(parameter); }

        protected abstract void ExecuteOverride(object parameter);
    }

    /// <summary>Opens an image file (png, jpg, bmp, gif, tif) into the editor.</summary>
    public class OpenImageCommand : ImageEditorCommandBase
    {
        public OpenImageCommand(Telerik.Windows.Controls.RadImageEditor owner) : base(owner) { }

        protected override void ExecuteOverride(object parameter)
        {
            var dialog = new Microsoft.Win32.OpenFileDialog { Filter = "Images|*.png;*.jpg;*.jpeg;*.bmp;*.gif;*.tif;*.tiff" };
            if (dialog.ShowDialog() != true) return;
            var provider = ImageFormatProviderManager.GetFormatProviderByExtension(Path.GetExtension(dialog.FileName));
            if (provider == null) return;
            using (var stream = File.OpenRead(dialog.FileName)) Owner.Image = provider.Import(stream);
        }
    }

}

namespace Telerik.Windows.Media.Imaging.FormatProviders
{
    public interface IImageFormatProvider
    {
        RadBitmap Import(Stream stream);

        byte[] Export(RadBitmap image);

        RadBitmap Import(byte[] data);
    }

    public static class ImageFormatProviderManager
    {
        private class WpfFormatProvider : IImageFormatProvider
        {
            private readonly Func<BitmapEncoder> createEncoder;

            public WpfFormatProvider(Func<BitmapEncoder> createEncoder) { this.createEncoder = createEncoder; }

            public RadBitmap Import(Stream stream)
            {
                var decoder = BitmapDecoder.Create(stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad);
                BitmapSource frame = decoder.Frames[0];
                frame.Freeze();
                return new RadBitmap(frame);
            }

            public RadBitmap Import(byte[] data)
            {
                using (var stream = new MemoryStream(data)) return Import(stream);
            }

            public byte[] Export(RadBitmap image)
            {
                var encoder = createEncoder();
                encoder.Frames.Add(BitmapFrame.Create(image.Bitmap));
                using (var stream = new MemoryStream())
                {
                    encoder.Save(stream);
                    return stream.ToArray();
                }
            }
        }

        private static readonly Dictionary<string, Func<BitmapEncoder>> encoders = new Dictionary<string, Func<BitmapEncoder>>(StringComparer.OrdinalIgnoreCase)
        {
            { "png", () => new PngBitmapEncoder() },
            { "jpg", () => new JpegBitmapEncoder() },
            { "jpeg", () => new JpegBitmapEncoder() },
            { "bmp", () => new BmpBitmapEncoder() },
            { "gif", () => new GifBitmapEncoder() },
            { "tif", () => new TiffBitmapEncoder() },
            { "tiff", () => new TiffBitmapEncoder() },
        };

        /// <summary>The provider for an extension ("png" or ".png"), or null for one it does not know.</summary>
        public static IImageFormatProvider GetFormatProviderByExtension(string extension)
        {
            if (string.IsNullOrEmpty(extension)) return null;
            Func<BitmapEncoder> create;
            return encoders.TryGetValue(extension.TrimStart('.'), out create) ? new WpfFormatProvider(create) : null;
        }
    }
}

namespace Telerik.Windows.Media.Imaging.Tools
{
    public interface ITool
    {
    }

    public class ResizeTool : ITool
    {
    }

    public class CropTool : ITool
    {
        /// <summary>Width divided by height of the crop rectangle; null keeps the image's own.</summary>
        public double? AspectRatio { get; set; }
    }
}

namespace Telerik.Windows.Controls
{
    public class RadImageEditor : Control
    {
        private RadBitmap image;

        public RadImageEditor()
        {
            History = new ImageHistory();
        }

        public ImageHistory History { get; private set; }

        public double ScaleFactor { get; set; }

        internal event EventHandler ImageChanged;

        public RadBitmap Image
        {
            get { return image; }
            set
            {
                image = value;
                ImageChanged?.Invoke(this, EventArgs.Empty);
                History.OnCurrentImageChanged(this);
            }
        }

        /// <summary>Runs a tool on the image: a crop tool with an aspect ratio crops the centre to it.</summary>
        public void ExecuteTool(ITool tool)
        {
            var crop = tool as CropTool;
            if (crop == null || image == null || !crop.AspectRatio.HasValue || crop.AspectRatio.Value <= 0) return;
            int width = image.Width, height = image.Height;
            double ratio = crop.AspectRatio.Value;
            int cropWidth = width, cropHeight = height;
            if (width > height * ratio) cropWidth = (int)Math.Round(height * ratio);
            else cropHeight = (int)Math.Round(width / ratio);
            var rect = new Int32Rect((width - cropWidth) / 2, (height - cropHeight) / 2, Math.Max(1, cropWidth), Math.Max(1, cropHeight));
            var cropped = new CroppedBitmap(image.Bitmap, rect);
            cropped.Freeze();
            Image = new RadBitmap(cropped);
        }
    }

    /// <summary>The editor with its commands: shows the image; Open runs OpenCommand, Save the SaveCommand set by its owner.</summary>
    public class RadImageEditorUI : ContentControl
    {
        private readonly System.Windows.Controls.Image display = new System.Windows.Controls.Image { Stretch = Stretch.Uniform };

        public RadImageEditorUI()
        {
            ImageEditor = new RadImageEditor();
            ImageEditor.ImageChanged += (s, e) => display.Source = ImageEditor.Image == null ? null : ImageEditor.Image.Bitmap;
            OpenCommand = new Telerik.Windows.Media.Imaging.ImageEditorCommands.OpenImageCommand(ImageEditor);
            Content = display;
        }

        public RadImageEditor ImageEditor { get; private set; }

        public RadBitmap Image
        {
            get { return ImageEditor.Image; }
            set { ImageEditor.Image = value; }
        }

        public ICommand OpenCommand { get; set; }

        public ICommand SaveCommand { get; set; }

        public bool IsOpenButtonVisible { get; set; } = true;
    }

    /// <summary>A group of image tools shown beside the editor.</summary>
    public class ImageToolsSection : ItemsControl
    {
    }
}
