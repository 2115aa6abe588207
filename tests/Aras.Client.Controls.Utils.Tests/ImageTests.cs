using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class ImageTests
    {
        [Fact]
        public void ImagesComeFromTheServerWithAPlaceholderForMissingOnes()
        {
            byte[] picture;
            using (Bitmap bitmap = new Bitmap(3, 2))
            using (MemoryStream stream = new MemoryStream())
            {
                bitmap.Save(stream, ImageFormat.Png);
                picture = stream.ToArray();
            }
            using (LocalServer server = new LocalServer(context =>
            {
                if (context.Request.Url.AbsolutePath != "/images/a.png")
                {
                    context.Response.StatusCode = 404;
                    return;
                }
                context.Response.ContentLength64 = picture.Length;
                context.Response.OutputStream.Write(picture, 0, picture.Length);
            }))
            {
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

        [Fact]
        public void IconsBesideTheAssemblyAreServedFromItsResources()
        {
            using (Image image = InternalUtils.GetImageA(new Uri(InternalUtils.ApplicationBaseUri, "icons/el_NotExists.gif").AbsoluteUri))
            {
                Assert.NotNull(image);
            }
        }
    }
}
