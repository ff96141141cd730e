// Stand-in for Telerik.Windows.Controls.ImageEditor: an image view with open/save commands, undo history, crop and resize tools, and WPF-codec format providers.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Telerik.Windows.Controls;
using Telerik.Windows.Media.Imaging;
using Telerik.Windows.Media.Imaging.FormatProviders;
using Telerik.Windows.Media.Imaging.ImageEditorCommands;
using Telerik.Windows.Media.Imaging.Tools;

namespace Telerik.Windows.Media.Imaging
{
    /// <summary>An editable bitmap (32-bit premultiplied BGRA).</summary>
    public class RadBitmap
    {
        public RadBitmap(BitmapSource source)
        {
            Bitmap = new WriteableBitmap(source.Format == PixelFormats.Pbgra32 ? source : new FormatConvertedBitmap(source, PixelFormats.Pbgra32, null, 0));
        }

        /// <summary>A copy of another bitmap.</summary>
        public RadBitmap(RadBitmap other) : this(other.Bitmap) { }

        public WriteableBitmap Bitmap { get; }
        public int Width => Bitmap.PixelWidth;
        public int Height => Bitmap.PixelHeight;
    }

    /// <summary>The editor's images, oldest first, with the current one last.</summary>
    public class ImageHistory
    {
        private readonly Stack<RadBitmap> _undo = new Stack<RadBitmap>();

        public event EventHandler CurrentImageChanged;

        public RadBitmap CurrentImage { get; private set; }
        public bool CanUndo => _undo.Count > 0;

        internal void SetCurrent(RadBitmap image, bool keepPrevious)
        {
            if (keepPrevious && CurrentImage != null) _undo.Push(CurrentImage);
            if (!keepPrevious) _undo.Clear();
            CurrentImage = image;
            CurrentImageChanged?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Undo only steps back in this stub; there is no Redo or CanRedo, unlike Telerik's
        /// ImageHistory, which also keeps undone images for redo.
        /// </summary>
        public RadBitmap Undo()
        {
            if (_undo.Count == 0) return CurrentImage;
            CurrentImage = _undo.Pop();
            CurrentImageChanged?.Invoke(this, EventArgs.Empty);
            return CurrentImage;
        }
    }
}

namespace Telerik.Windows.Media.Imaging.FormatProviders
{
    public interface IImageFormatProvider
    {
        IEnumerable<string> SupportedExtensions { get; }
        RadBitmap Import(Stream input);
        RadBitmap Import(byte[] input);
        byte[] Export(RadBitmap image);
    }

    /// <summary>Reads and writes one format through WPF's codecs.</summary>
    public class BitmapCodecFormatProvider : IImageFormatProvider
    {
        private readonly Func<BitmapEncoder> _encoder;

        public BitmapCodecFormatProvider(Func<BitmapEncoder> encoder, params string[] extensions)
        {
            _encoder = encoder;
            SupportedExtensions = extensions;
        }

        public IEnumerable<string> SupportedExtensions { get; }

        public RadBitmap Import(Stream input)
        {
            var decoder = BitmapDecoder.Create(input, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad);
            return new RadBitmap(decoder.Frames[0]);
        }

        /// <summary>Reads an image held in memory (a stored photo's bytes).</summary>
        public RadBitmap Import(byte[] input)
        {
            using (var stream = new MemoryStream(input)) return Import(stream);
        }

        public byte[] Export(RadBitmap image)
        {
            var encoder = _encoder();
            encoder.Frames.Add(BitmapFrame.Create(image.Bitmap));
            using (var ms = new MemoryStream())
            {
                encoder.Save(ms);
                return ms.ToArray();
            }
        }
    }

    /// <summary>Finds the format provider for a file extension (with or without the dot).</summary>
    public static class ImageFormatProviderManager
    {
        private static readonly List<IImageFormatProvider> Providers = new List<IImageFormatProvider>
        {
            new BitmapCodecFormatProvider(() => new PngBitmapEncoder(), "png"),
            new BitmapCodecFormatProvider(() => new JpegBitmapEncoder(), "jpg", "jpeg"),
            new BitmapCodecFormatProvider(() => new BmpBitmapEncoder(), "bmp"),
            new BitmapCodecFormatProvider(() => new GifBitmapEncoder(), "gif"),
            new BitmapCodecFormatProvider(() => new TiffBitmapEncoder(), "tif", "tiff")
        };

        public static IImageFormatProvider GetFormatProviderByExtension(string extension)
        {
            if (string.IsNullOrEmpty(extension)) return null;
            var ext = extension.TrimStart('.').ToLowerInvariant();
            foreach (var p in Providers)
                foreach (var e in p.SupportedExtensions)
                    if (e == ext) return p;
            return null;
        }
    }
}

namespace Telerik.Windows.Media.Imaging.ImageEditorCommands
{
    /// <summary>An error met by an editor command; Handled tells that someone dealt with it.</summary>
    public class CommandErrorEventArgs : EventArgs
    {
        public CommandErrorEventArgs(Exception exception) { Exception = exception; }
        public Exception Exception { get; }
        public bool Handled { get; set; }
    }

    /// <summary>A command of an image editor: Execute runs ExecuteOverride while the editor can take it.</summary>
    public abstract class ImageEditorCommandBase : ICommand
    {
        protected ImageEditorCommandBase(RadImageEditor owner) { Owner = owner; }

        public RadImageEditor Owner { get; }

        public event EventHandler CanExecuteChanged { add => CommandManager.RequerySuggested += value; remove => CommandManager.RequerySuggested -= value; }

        public virtual bool CanExecute(object parameter) => Owner != null && Owner.IsEnabled;

        public void Execute(object parameter)
        {
            if (CanExecute(parameter)) ExecuteOverride(parameter);
        }

        protected abstract void ExecuteOverride(object parameter);
    }

    /// <summary>Opens an image file into the editor.</summary>
    public class OpenImageCommand : ImageEditorCommandBase
    {
        public OpenImageCommand(RadImageEditor owner) : base(owner) { }

        protected override void ExecuteOverride(object parameter)
        {
            var dialog = new Microsoft.Win32.OpenFileDialog { Filter = "Images|*.png;*.jpg;*.jpeg;*.bmp;*.gif;*.tif;*.tiff" };
            if (dialog.ShowDialog() != true) return;
            var provider = ImageFormatProviderManager.GetFormatProviderByExtension(Path.GetExtension(dialog.FileName));
            if (provider == null) return;
            using (var stream = dialog.OpenFile()) Owner.Image = provider.Import(stream);
        }
    }

    /// <summary>Saves the editor's image to a file.</summary>
    public class SaveImageCommand : ImageEditorCommandBase
    {
        public SaveImageCommand(RadImageEditor owner) : base(owner) { }

        public override bool CanExecute(object parameter) => base.CanExecute(parameter) && Owner.Image != null;

        protected override void ExecuteOverride(object parameter)
        {
            var dialog = new Microsoft.Win32.SaveFileDialog { Filter = "PNG|*.png|JPEG|*.jpg|Bitmap|*.bmp" };
            if (dialog.ShowDialog() != true) return;
            var provider = ImageFormatProviderManager.GetFormatProviderByExtension(Path.GetExtension(dialog.FileName)) ?? ImageFormatProviderManager.GetFormatProviderByExtension("png");
            File.WriteAllBytes(dialog.FileName, provider.Export(Owner.Image));
        }
    }
}

namespace Telerik.Windows.Media.Imaging.Tools
{
    /// <summary>An operation the editor can run on its image.</summary>
    public interface ITool
    {
        /// <summary>
        /// The tool contract here has only a name and an Apply step, unlike Telerik's ITool, which
        /// also has members for a tool's settings UI and preview.
        /// </summary>
        string Name { get; }
        RadBitmap Apply(RadBitmap image);
    }

    /// <summary>Crops the middle of the image to AspectRatio (width / height); 0 keeps the image.</summary>
    public class CropTool : ITool
    {
        public virtual string Name => "Crop";
        public double AspectRatio { get; set; }

        public virtual RadBitmap Apply(RadBitmap image)
        {
            if (AspectRatio <= 0) return image;
            int w = image.Width, h = image.Height;
            int cw = w, ch = (int)Math.Round(w / AspectRatio);
            if (ch > h) { ch = h; cw = (int)Math.Round(h * AspectRatio); }
            var rect = new Int32Rect((w - cw) / 2, (h - ch) / 2, Math.Max(1, cw), Math.Max(1, ch));
            return new RadBitmap(new CroppedBitmap(image.Bitmap, rect));
        }
    }

    /// <summary>Scales the image by Scale (1 keeps its size).</summary>
    public class ResizeTool : FrameworkElement, ITool
    {
        public double Scale { get; set; } = 1;

        string ITool.Name => "Resize";

        public RadBitmap Apply(RadBitmap image)
        {
            if (Scale <= 0 || Scale == 1) return image;
            return new RadBitmap(new TransformedBitmap(image.Bitmap, new ScaleTransform(Scale, Scale)));
        }
    }
}

namespace Telerik.Windows.Controls
{
    /// <summary>
    /// Shows Image; ScaleFactor 0 fits it to the view, other values zoom. Each new image and each
    /// tool run goes into History.
    /// </summary>
    public class RadImageEditor : Control
    {
        public static readonly DependencyProperty ImageProperty = DependencyProperty.Register(nameof(Image), typeof(RadBitmap), typeof(RadImageEditor), new PropertyMetadata(null, OnImageChanged));
        public static readonly DependencyProperty ScaleFactorProperty = DependencyProperty.Register(nameof(ScaleFactor), typeof(double), typeof(RadImageEditor), new PropertyMetadata(0.0, (d, e) => ((RadImageEditor)d).UpdateView()));

        private readonly Image _view = new Image();
        private bool _fromTool;

        public RadImageEditor()
        {
            History = new ImageHistory();
            var template = new ControlTemplate(typeof(RadImageEditor));
            var scroll = new FrameworkElementFactory(typeof(ScrollViewer));
            scroll.SetValue(ScrollViewer.HorizontalScrollBarVisibilityProperty, ScrollBarVisibility.Auto);
            scroll.SetValue(ScrollViewer.VerticalScrollBarVisibilityProperty, ScrollBarVisibility.Auto);
            scroll.SetValue(ContentControl.ContentProperty, _view);
            template.VisualTree = scroll;
            Template = template;
        }

        public RadBitmap Image { get => (RadBitmap)GetValue(ImageProperty); set => SetValue(ImageProperty, value); }
        public double ScaleFactor { get => (double)GetValue(ScaleFactorProperty); set => SetValue(ScaleFactorProperty, value); }
        public ImageHistory History { get; }

        /// <summary>Runs the tool on the current image and makes the result current (undoable).</summary>
        public void ExecuteTool(ITool tool)
        {
            if (Image == null || tool == null) return;
            _fromTool = true;
            try { Image = tool.Apply(Image); }
            finally { _fromTool = false; }
        }

        private static void OnImageChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var editor = (RadImageEditor)d;
            editor.History.SetCurrent((RadBitmap)e.NewValue, editor._fromTool);
            editor.UpdateView();
        }

        private void UpdateView()
        {
            _view.Source = Image?.Bitmap;
            if (ScaleFactor <= 0)
            {
                _view.Stretch = Stretch.Uniform;
                _view.Width = double.NaN;
                _view.Height = double.NaN;
            }
            else if (Image != null)
            {
                _view.Stretch = Stretch.Fill;
                _view.Width = Image.Width * ScaleFactor;
                _view.Height = Image.Height * ScaleFactor;
            }
        }
    }

    /// <summary>A titled group of toolbar buttons.</summary>
    public class ImageToolsSection : HeaderedItemsControl
    {
        public string SearchTags { get; set; }

        public ImageToolsSection()
        {
            ItemsPanel = new ItemsPanelTemplate(new FrameworkElementFactory(typeof(StackPanel)) { });
        }
    }

    /// <summary>
    /// An image editor with a toolbar: Open and Save buttons (OpenCommand, SaveCommand, the Open one
    /// shown while IsOpenButtonVisible), Undo, then the Toolbar items (sections as they are, tools as
    /// buttons that run them).
    /// </summary>
    public class RadImageEditorUI : Control
    {
        public static readonly DependencyProperty ImageProperty = DependencyProperty.Register(nameof(Image), typeof(RadBitmap), typeof(RadImageEditorUI), new PropertyMetadata(null, (d, e) => ((RadImageEditorUI)d).ImageEditor.Image = (RadBitmap)e.NewValue));
        public static readonly DependencyProperty IsOpenButtonVisibleProperty = DependencyProperty.Register(nameof(IsOpenButtonVisible), typeof(bool), typeof(RadImageEditorUI), new PropertyMetadata(true, (d, e) => ((RadImageEditorUI)d)._open.Visibility = (bool)e.NewValue ? Visibility.Visible : Visibility.Collapsed));
        public static readonly DependencyProperty OpenCommandProperty = DependencyProperty.Register(nameof(OpenCommand), typeof(ICommand), typeof(RadImageEditorUI), new PropertyMetadata(null, (d, e) => ((RadImageEditorUI)d)._open.Command = (ICommand)e.NewValue));
        public static readonly DependencyProperty SaveCommandProperty = DependencyProperty.Register(nameof(SaveCommand), typeof(ICommand), typeof(RadImageEditorUI), new PropertyMetadata(null, (d, e) => ((RadImageEditorUI)d)._save.Command = (ICommand)e.NewValue));

        private readonly Button _open = new Button { Content = "Open", Margin = new Thickness(2) };
        private readonly Button _save = new Button { Content = "Save", Margin = new Thickness(2) };
        private readonly WrapPanel _toolbar = new WrapPanel();

        public RadImageEditorUI()
        {
            ImageEditor = new RadImageEditor();
            ImageEditor.History.CurrentImageChanged += (s, e) => { if (!ReferenceEquals(Image, ImageEditor.Image)) SetCurrentValue(ImageProperty, ImageEditor.Image); };
            OpenCommand = new OpenImageCommand(ImageEditor);
            SaveCommand = new SaveImageCommand(ImageEditor);
            var undo = new Button { Content = "Undo", Margin = new Thickness(2) };
            undo.Click += (s, e) => { if (ImageEditor.History.CanUndo) ImageEditor.Image = ImageEditor.History.Undo(); };
            Toolbar = new ObservableCollection<object>();
            Toolbar.CollectionChanged += (s, e) => BuildToolbar(undo);
            BuildToolbar(undo);

            var root = new DockPanel();
            DockPanel.SetDock(_toolbar, Dock.Top);
            root.Children.Add(_toolbar);
            root.Children.Add(ImageEditor);
            var template = new ControlTemplate(typeof(RadImageEditorUI));
            var host = new FrameworkElementFactory(typeof(ContentPresenter));
            host.SetValue(ContentPresenter.ContentProperty, root);
            template.VisualTree = host;
            Template = template;
        }

        public RadImageEditor ImageEditor { get; }
        public RadBitmap Image { get => (RadBitmap)GetValue(ImageProperty); set => SetValue(ImageProperty, value); }
        public bool IsOpenButtonVisible { get => (bool)GetValue(IsOpenButtonVisibleProperty); set => SetValue(IsOpenButtonVisibleProperty, value); }
        public ICommand OpenCommand { get => (ICommand)GetValue(OpenCommandProperty); set => SetValue(OpenCommandProperty, value); }
        public ICommand SaveCommand { get => (ICommand)GetValue(SaveCommandProperty); set => SetValue(SaveCommandProperty, value); }

        /// <summary>Sections and tools shown after the built-in buttons.</summary>
        public ObservableCollection<object> Toolbar { get; }

        private void BuildToolbar(Button undo)
        {
            _toolbar.Children.Clear();
            _toolbar.Children.Add(_open);
            _toolbar.Children.Add(_save);
            _toolbar.Children.Add(undo);
            foreach (var item in Toolbar)
            {
                if (item is ITool tool)
                {
                    var run = new Button { Content = tool.Name, Margin = new Thickness(2) };
                    run.Click += (s, e) => ImageEditor.ExecuteTool(tool);
                    _toolbar.Children.Add(run);
                }
                else if (item is UIElement element)
                {
                    _toolbar.Children.Add(element);
                }
            }
        }
    }
}
