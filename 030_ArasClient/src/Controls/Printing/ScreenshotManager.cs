/*
 * Captures a browser window's client area as a base64 image. ParseParams turns a
 * semicolon-separated string of Name:value pairs into a ScreenshotObject. TakeScreenshot then
 * either captures the window onto a white canvas or pastes the capture onto a base image passed in
 * as base64. The capture finds the window handle through the MSHTML document, renders the whole
 * window with PrintWindow and crops the requested rectangle; the result is encoded as JPEG or PNG
 * depending on IeVersion.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using mshtml;
using Aras.Client.Controls;
using System.Windows.Forms;

namespace Aras.Client.Controls.Printing
{
    internal class ScreenshotManager
    {
        /// <summary>
        /// A null or empty string yields an all-default object. Otherwise every public property of
        /// ScreenshotObject is tried against the entries, so unknown entries are ignored and
        /// missing ones keep their defaults.
        /// </summary>
        internal ScreenshotObject ParseParams(string param)
        {
            var result = new ScreenshotObject();

            if (string.IsNullOrEmpty(param))
            {
                return result;
            }

            var properties = param.Split(new[] { ";" }, StringSplitOptions.None);
            var targetObjProperties = result.GetType()
                                            .GetProperties();

            foreach (var objProp in targetObjProperties)
            {
                TrySetObjectProperty(objProp, properties, result);
            }

            return result;
        }

        private static void TrySetObjectProperty(PropertyInfo objProp, System.Collections.Generic.IEnumerable<string> properties, ScreenshotObject result)
        {
            // An entry matches when it contains the property name anywhere, and the first match
            // wins. Example: "ScreenshotWidth:800" has its colon at index 15, so Remove(0, 16)
            // leaves "800", which ChangeType turns into the int 800. Entries without a colon, or
            // starting with one, are skipped; a value that cannot be converted throws.
            var objPropValue = properties.FirstOrDefault(x => x.Contains(objProp.Name));
            if (string.IsNullOrEmpty(objPropValue))
            {
                return;
            }

            objPropValue = objPropValue.Trim();
            var startPosition = objPropValue.IndexOf(':');

            if (startPosition <= 0)
            {
                return;
            }

            var value = objPropValue.Remove(0, startPosition + 1);
            objProp.SetValue(result, Convert.ChangeType(value, objProp.PropertyType), null);
        }

        /// <summary>
        /// Waits 150 ms in every case and a further 250 ms before a fresh capture. When Base64Image
        /// is set, it merges instead of capturing onto a blank canvas.
        /// </summary>
        internal string TakeScreenshot(ScreenshotObject obj, object window)
        {
            Thread.Sleep(150);

            if (string.IsNullOrEmpty(obj.Base64Image))
            {
                Thread.Sleep(250);
                return CreateScreenshot(obj, window);
            }

            return MergeImage(obj, window);
        }

        /// <summary>
        /// The output has the base image's size. The window capture is drawn over it at
        /// CurrentWindowPosition, and any part past the edges is clipped.
        /// </summary>
        private string MergeImage(ScreenshotObject obj, object window)
        {
            var baseImage = Base64ToImage(obj.Base64Image);
            using (var bitmap = new Bitmap(baseImage.Width, baseImage.Height))
            {
                using (var g = Graphics.FromImage(bitmap))
                {
                    var windowImage = PrintWindow(window, obj.WindowLocationX, obj.WindowLocationY, obj.ScreenshotWidth, obj.ScreenshotHeight);

                    g.DrawImage(baseImage, 0, 0);
                    g.DrawImage(windowImage, obj.CurrentWindowPositionX, obj.CurrentWindowPositionY);
                    g.Save();

                    return GetBase64String(bitmap, obj.IeVersion);
                }
            }
        }

        internal string CreateScreenshot(ScreenshotObject obj, object window)
        {
            // The canvas is ScrollbarWidth by ScrollbarHeight and filled white, with the capture
            // at its top-left; any area the capture does not cover stays white.
            using (var resultBitmap = new Bitmap(obj.ScrollbarWidth, obj.ScrollbarHeight))
            {
                var bitmap = PrintWindow(window, obj.WindowLocationX, obj.WindowLocationY, obj.ScreenshotWidth, obj.ScreenshotHeight);
                var g = Graphics.FromImage(resultBitmap);

                var brush = new SolidBrush(Color.White);

                g.FillRectangle(brush, 0, 0, obj.ScrollbarWidth, obj.ScrollbarHeight);
                g.DrawImage(bitmap, 0, 0);
                return GetBase64String(resultBitmap, obj.IeVersion);
            }
        }

        private string GetBase64String(Bitmap bitmap, int ieVerison)
        {
            using (var ms = new MemoryStream())
            {
                var encoder = Encoder.Quality;
                // An IeVersion below 10 gives JPEG, otherwise PNG; the quality parameter is fixed
                // at 100.
                var codec = GetEncoder(ieVerison < 10 ? ImageFormat.Jpeg : ImageFormat.Png);
                var parameters = new EncoderParameters(1);
                var parameter = new EncoderParameter(encoder, 100L);
                parameters.Param[0] = parameter;
                bitmap.Save(ms, codec, parameters);
                return Convert.ToBase64String(ms.ToArray());
            }
        }

        private Image Base64ToImage(string base64String)
        {
            var imageBytes = Convert.FromBase64String(base64String);
            // The stream is left open because Image.FromStream needs it for the whole life of the
            // returned image.
            var ms = new MemoryStream(imageBytes, 0, imageBytes.Length);

            ms.Write(imageBytes, 0, imageBytes.Length);

            return Image.FromStream(ms, true);
        }

        private ImageCodecInfo GetEncoder(ImageFormat format)
        {
            var codecs = ImageCodecInfo.GetImageDecoders();
            return codecs.FirstOrDefault(codec => codec.FormatID == format.Guid);
        }

        /// <summary>
        /// Captures the full window, then crops width by height pixels. The source offset is the
        /// distance between the client area's screen origin and (startX, startY). Example: a client
        /// left of 100 and a startX of 150 give a horizontal offset of 50.
        /// </summary>
        private static Bitmap PrintWindow(object window, int startX, int startY, int width, int height)
        {
            var hwnd = GetHwnd(window);
            var windowRect = new NativeStructures.RECT();
            NativeMethods.GetClientRect(hwnd, ref windowRect);
            NativeMethods.ClientToScreen(hwnd, ref windowRect);

            var source = GetSourceBitmap(windowRect, hwnd);

            var result = new Bitmap(width, height);
            var graph = Graphics.FromImage(result);

            var srcRectangle = new Rectangle(
                Math.Abs(windowRect.left - startX),
                Math.Abs(windowRect.top - startY),
                width,
                height);
            var destRectangle = new Rectangle(0, 0, width, height);

            graph.DrawImage(source, destRectangle, srcRectangle, GraphicsUnit.Pixel);
            return result;
        }

        /// <summary>
        /// Gets the source of bitmap of window.
        /// </summary>
        /// <param name="rect">The rect.</param>
        /// <param name="hwnd">The window handle.</param>
        /// <returns></returns>
        private static Bitmap GetSourceBitmap(NativeStructures.RECT rect, IntPtr hwnd)
        {
            // The HDC is released before the Graphics is disposed, which GetHdc requires before
            // the Graphics is used again or freed.
            var screenShot = new Bitmap(rect.right, rect.bottom, PixelFormat.Format32bppArgb);
            var graphics = Graphics.FromImage(screenShot);
            var hdc = graphics.GetHdc();
            NativeMethods.PrintWindow(hwnd, hdc, 0);
            graphics.ReleaseHdc(hdc);
            graphics.Dispose();
            return screenShot;
        }

        /// <summary>
        /// Gets the handle of window.
        /// </summary>
        /// <param name="window">The browser window.</param>
        /// <returns>IntPtr - window handle</returns>
        private static IntPtr GetHwnd(object window)
        {
            // The cast throws if window is not an MSHTML window. The loop retries until the
            // document can be used as an IOleWindow, whose GetWindow returns the handle.
            var htmlWindow = (HTMLWindow2)window;
            IOleWindow htmlDocument = null;
            while (htmlDocument == null)
            {
                htmlDocument = htmlWindow.document as IOleWindow;
            }
            return htmlDocument.GetWindow();
        }
    }
}
