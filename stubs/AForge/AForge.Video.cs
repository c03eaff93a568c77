// Stand-in for the AForge.NET video library (AForge.Video and AForge.Video.DirectShow), which no
// registry here serves and whose DirectShow capture runs only on Windows. It holds only the members
// 004's Telas/WebCam.xaml.cs calls: one stand-in capture device that, once started, raises NewFrame
// about fifteen times a second on its own thread with a generated picture (a moving bar and the time).
using System;
using System.Drawing;
using System.Threading;

namespace AForge.Video
{
    public delegate void NewFrameEventHandler(object sender, NewFrameEventArgs eventArgs);

    public class NewFrameEventArgs : EventArgs
    {
        public NewFrameEventArgs(Bitmap frame) { Frame = frame; }

        public Bitmap Frame { get; private set; }
    }
}

namespace AForge.Video.DirectShow
{
    using AForge.Video;

    public static class FilterCategory
    {
        public static readonly Guid VideoInputDevice = new Guid("860BB310-5D01-11D0-BD3B-00A0C911CE86");
    }

    public class FilterInfo
    {
        public FilterInfo(string monikerString) { MonikerString = monikerString; }

        public string MonikerString { get; private set; }
    }

    /// <summary>Devices of a category: the stand-in camera for video input, none for the others.</summary>
    public class FilterInfoCollection
    {
        private readonly FilterInfo[] _dispositivos;

        public FilterInfoCollection(Guid category)
        {
            _dispositivos = category == FilterCategory.VideoInputDevice
                ? new[] { new FilterInfo("@stub:webcam:0") }
                : new FilterInfo[0];
        }

        public FilterInfo this[int index] { get { return _dispositivos[index]; } }
    }

    public class VideoCaptureDevice
    {
        private Thread _captura;
        private volatile bool _parar;

        public VideoCaptureDevice(string deviceMoniker)
        {
            if (deviceMoniker != "@stub:webcam:0")
                throw new ArgumentException("Dispositivo de vídeo não encontrado: " + deviceMoniker);
        }

        public event NewFrameEventHandler NewFrame;

        public bool IsRunning { get { return _captura != null && _captura.IsAlive; } }

        public void Start()
        {
            if (IsRunning) return;
            _parar = false;
            _captura = new Thread(Capturar) { IsBackground = true };
            _captura.Start();
        }

        public void Stop()
        {
            _parar = true;
            if (_captura != null && _captura != Thread.CurrentThread) _captura.Join();
            _captura = null;
        }

        private void Capturar()
        {
            for (int quadro = 0; !_parar; quadro++)
            {
                using (var imagem = new Bitmap(320, 240))
                {
                    using (var g = Graphics.FromImage(imagem))
                    {
                        g.Clear(Color.DimGray);
                        g.FillRectangle(Brushes.SteelBlue, quadro * 4 % 320, 0, 20, 240);
                        g.DrawString(DateTime.Now.ToString("HH:mm:ss.fff"), SystemFonts.DefaultFont, Brushes.White, 10, 10);
                    }
                    NewFrame?.Invoke(this, new NewFrameEventArgs(imagem));
                }
                Thread.Sleep(66);
            }
        }
    }
}
