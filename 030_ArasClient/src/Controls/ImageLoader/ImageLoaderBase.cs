/*
 * Base for loaders that request a set of image URLs through ImageLoaderManager and, as each image
 * arrives, have the subclass apply images on the owning control's thread. imagesNotLoadedYet
 * shrinks as callbacks arrive, under a lock object the manager keeps for each loader. Break stops
 * further applying without stopping the callbacks.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;

namespace Aras.Client.Controls.ImageLoader
{
    public abstract class ImageLoaderBase
    {
        internal Control invokeControl = null;

        private List<string> imageUrls = new List<string>();

        internal List<string> imagesNotLoadedYet = new List<string>();

        private bool isControlEnabled = true;

        protected ImageLoaderBase(Control invokeControl, params string[] images)
        {
            this.invokeControl = invokeControl;
            this.imageUrls.AddRange(images);
            this.imagesNotLoadedYet.AddRange(images);
        }
        
        public virtual void LoadImages()
        {
            // With a null control, no request is made and no callback runs.
            if (this.invokeControl == null)
            { return; }

            ImageLoaderManager.AddImageLoader(this);
                        
            foreach (string url in this.imageUrls)
            {
                ImageLoaderManager.LoadImage(url, this.OnLoadEventHandler);
            }
        }

        public static Image GetImage(string imgPath)
        {
            return InternalUtils.GetImageFromCacheR(imgPath);
        }
        
        /// <summary>
        /// Runs once per loaded URL, possibly off the control's thread. BeginInvoke queues
        /// AssignImages onto the control's thread without waiting. RemoveImageLoader runs in
        /// finally after every callback, even when the lock or the invoke throws.
        /// </summary>
        private void OnLoadEventHandler(object sender, ImageLoadedEventArgs e)
        {
            try
            {
                lock (ImageLoaderManager.imageLoaderLocker[this])
                {
                    this.imagesNotLoadedYet.Remove(e.ImageUrl);

                    //if Control was removed from form (e.g. Tab or UserControl) we should cancel delayed image loading
                    if (isControlEnabled)
                    {
                        if (this.invokeControl.InvokeRequired)
                        {
                            this.invokeControl.BeginInvoke(new OnImageLoaded(this.AssignImages));
                        }
                        else
                        {
                            this.AssignImages();
                        }
                    }

                }
             }
             finally
             { 
               ImageLoaderManager.RemoveImageLoader(this);
              
             }
           
        }

        /// <summary>
        /// May run once per arrived image, so imagesNotLoadedYet can still hold URLs when it is
        /// called.
        /// </summary>
        public abstract void AssignImages();

        public void Break()
        {
            this.isControlEnabled = false;
        }
    }
}
