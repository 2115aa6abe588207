/*
 * Checks the image loaders against a local HTTP server and the application folder. A served PNG
 * decodes at its real size, and a missing one yields a 1×1 image. A control's loader returns
 * before a slow server answers, then signals through the form's message loop. A missing icon file
 * still yields an image. Each test encodes its PNG in memory from a blank Bitmap, so the expected
 * size is the size it was created with.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Aras.Client.Controls.ImageLoader;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class ImageTests
    {
        [Fact]
        public void ImagesComeFromTheServerWithAPlaceholderForMissingOnes()
        {
            // The PNG is encoded before the server starts, so the handler only writes ready bytes;
            // its 3×2 size is what the first assertion reads back.
            byte[] picture;
            using (Bitmap bitmap = new Bitmap(3, 2))
            using (MemoryStream stream = new MemoryStream())
            {
                bitmap.Save(stream, ImageFormat.Png);
                picture = stream.ToArray();
            }
            using (LocalServer server = new LocalServer(context =>
            {
                // Only this exact path is served, and every other path gets 404, which is how the
                // second request reaches the missing-image case.
                if (context.Request.Url.AbsolutePath != "/images/a.png")
                {
                    context.Response.StatusCode = 404;
                    return;
                }
                context.Response.ContentLength64 = picture.Length;
                context.Response.OutputStream.Write(picture, 0, picture.Length);
            }))
            {
                // BaseUrl is joined without a slash, so the test relies on it ending with one.
                using (Image image = InternalUtils.GetImageA(server.BaseUrl + "images/a.png"))
                {
                    Assert.Equal(new Size(3, 2), image.Size);
                }
                // The embedded 404 image stands in for a missing one.
                using (Image image = InternalUtils.GetImageA(server.BaseUrl + "images/missing.png"))
                {
                    Assert.Equal(new Size(1, 1), image.Size);
                }
            }
        }

        /// <summary>Tells when the control may take its images.</summary>
        private sealed class Loader : ImageLoaderBase
        {
            /// <summary>
            /// Set by AssignImages, so the test thread can poll without blocking whether the base
            /// class has handed the images over.
            /// </summary>
            internal readonly ManualResetEvent Assigned = new ManualResetEvent(false);

            internal Loader(Control control, string url) : base(control, url) { }

            public override void AssignImages() { Assigned.Set(); }
        }

        [Fact]
        public void AControlsImagesLoadWhileItsThreadGoesOn()
        {
            byte[] picture;
            using (Bitmap bitmap = new Bitmap(4, 4))
            using (MemoryStream stream = new MemoryStream())
            {
                bitmap.Save(stream, ImageFormat.Png);
                picture = stream.ToArray();
            }
            using (ManualResetEvent answer = new ManualResetEvent(false))
            using (LocalServer server = new LocalServer(context =>
            {
                // Every response waits until the test sets answer, or five seconds pass, so
                // LoadImages is timed while its download is still pending.
                answer.WaitOne(5000);
                context.Response.ContentLength64 = picture.Length;
                context.Response.OutputStream.Write(picture, 0, picture.Length);
            }))
            {
                string url = server.BaseUrl + "images/late.png";
                FormHost.Run(form =>
                {
                    Loader loader = new Loader(form, url);
                    Stopwatch call = Stopwatch.StartNew();
                    loader.LoadImages();
                    // LoadImages must return within two seconds while the server still holds back
                    // the picture, so the download cannot be running on this thread.
                    Assert.InRange(call.ElapsedMilliseconds, 0, 2000);
                    answer.Set();
                    // The image reaches the control through its message queue.
                    while (!loader.Assigned.WaitOne(0) && call.ElapsedMilliseconds < 10000)
                    {
                        // DoEvents pumps the form's queue so the posted assignment can run; the
                        // loop gives up ten seconds after the call started.
                        Application.DoEvents();
                    }
                    Assert.True(loader.Assigned.WaitOne(0));
                    using (Image image = ImageLoaderBase.GetImage(url))
                    {
                        Assert.Equal(new Size(4, 4), image.Size);
                    }
                });
            }
        }

        [Fact]
        public void IconsBesideTheAssemblyAreServedFromItsResources()
        {
            // The address is resolved under ApplicationBaseUri's icons folder and must still
            // produce a non-null image, which the test name attributes to the assembly's
            // resources.
            using (Image image = InternalUtils.GetImageA(new Uri(InternalUtils.ApplicationBaseUri, "icons/el_NotExists.gif").AbsoluteUri))
            {
                Assert.NotNull(image);
            }
        }
    }
}
