/*
 * Loads images by URL on thread-pool threads and tracks image loaders per control. LoadImage
 * answers blank URLs and cached images at once. Otherwise it adds the caller's handler to a
 * per-URL multicast delegate and queues LoadAsync only for the first request of that URL, so
 * concurrent requests share one fetch. LoadAsync fetches the image, then fires and removes the
 * combined delegate under the same lock. AddImageLoader, RemoveImageLoader and Break keep an
 * ImageLoadersInfo for each invoke control, and take its Locker before the list lock.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Aras.Net;
using Aras.IOM;
using Aras.Diagnostics;

namespace Aras.Client.Controls.ImageLoader
{
	/// <summary>
	/// Description of ImageLoadedEventArgs.
	/// </summary>
	internal class ImageLoadedEventArgs : EventArgs
	{
		string imgUrl;
		
		internal ImageLoadedEventArgs(String imgUrl)
		{
			this.imgUrl = imgUrl;
		}
		
		internal String ImageUrl
		{
			get { return imgUrl; }
		}
	}
	
	/// <summary>
	/// Description of ImageLoaderManager.
	/// </summary>
	public static class ImageLoaderManager
	{
		/// <summary>
		/// Pending loads keyed by URL. An entry exists only from the first LoadImage for a URL
		/// until its LoadAsync fires the handlers, and locking this dictionary also covers the
		/// cache check.
		/// </summary>
		private static Dictionary<string, EventHandler<ImageLoadedEventArgs>> imageOnLoadHandlers = new Dictionary<string, EventHandler<ImageLoadedEventArgs>>();
		private static Dictionary<Control, ImageLoadersInfo> controlImageLoaders = new Dictionary<Control, ImageLoadersInfo>();
		/// <summary>
		/// Maps each registered loader to the Locker of its control's ImageLoadersInfo.
		/// Dictionary.Add in AddImageLoader throws if the same loader is registered twice.
		/// </summary>
		internal static Dictionary<ImageLoaderBase, Locker> imageLoaderLocker = new Dictionary<ImageLoaderBase, Locker>();
		
		internal static void LoadImage(string imgUrl, OnLoadEventHandler onLoadEventHandler)
		{
			// A blank or whitespace-only URL never reaches the loader, and the handler runs
			// synchronously on the caller's thread. A null URL throws here.
			if (imgUrl.Trim().Length == 0)
			{
				onLoadEventHandler(null, new ImageLoadedEventArgs(imgUrl));
				return;
			}
			
			lock(imageOnLoadHandlers)
			{
				// The cache is checked under the lock, so the handler is either called here or
				// added to an entry that LoadAsync has not yet fired.
				Image image = InternalUtils.GetImageFromCacheR(imgUrl);
				
				if (image != null)
				{
					onLoadEventHandler(null, new ImageLoadedEventArgs(imgUrl));
					return;
				}
				
				// Example: three calls for the same uncached URL before its load finishes create
				// one entry on the first call and queue one work item. The later two only add
				// their handlers, so all three run from a single LoadAsync.
				bool loadIsRequired = false;
				EventHandler<ImageLoadedEventArgs> imageOnLoad;
				
				if (!imageOnLoadHandlers.TryGetValue(imgUrl, out imageOnLoad))
				{
					loadIsRequired = true;
				}
				
				imageOnLoad += new EventHandler<ImageLoadedEventArgs>(onLoadEventHandler);
				imageOnLoadHandlers[imgUrl] = imageOnLoad;
				
				if (loadIsRequired)
					System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(LoadAsync), imgUrl);
			}
		}
		
		/// <summary>
		/// Runs on a thread-pool thread, outside the lock taken by
		/// LoadImage.
		/// </summary>
		private static void LoadAsync(Object imgUrlParam)
		{
			// The URL arrives boxed as the WaitCallback state object.
			string imgUrl = imgUrlParam.ToString();
			try
			{
				// The returned value is not kept here. Handlers receive only the URL in
				// ImageLoadedEventArgs, with a null sender.
				InternalUtils.GetImageR(imgUrl);
			}
			catch (Exception ex)
			{
				// A failed load leaves the image out of the cache; the handlers below still run.
				UnhandledErrorHandler.HandleException(ex);
			}
			
			lock(imageOnLoadHandlers)
			{
				EventHandler<ImageLoadedEventArgs> imageOnLoad;
				
				if (imageOnLoadHandlers.TryGetValue(imgUrl, out imageOnLoad))
				{
					// All handlers queued for this URL run here, on the thread-pool thread and
					// with the lock held. The entry is removed only afterwards, so a later
					// LoadImage for the URL starts a fresh entry and a fresh load.
					imageOnLoad(null, new ImageLoadedEventArgs(imgUrl));
					imageOnLoadHandlers.Remove(imgUrl);
				}
			}
		}

		#region manipulating watcher threads

		/// <summary>
		/// Stops image lodaing.
		/// </summary>
		/// <param name="control">Control, from which image lodaing to stop.</param>
		public static void Break(Control control)
		{
			ImageLoadersInfo imageLoadersInfo;
			
			// Does nothing for a control with no registered loaders. Takes the Locker before the
			// list lock, the same order RemoveImageLoader uses.
			if (controlImageLoaders.TryGetValue(control, out imageLoadersInfo))
			{
				List<ImageLoaderBase> imageLoaders = imageLoadersInfo.ListOfLoaders;
				
				lock(imageLoadersInfo.Locker)
				{
					lock(imageLoaders)
					{
						imageLoaders.Clear();
					}
					
					// The whole entry is dropped, so a later AddImageLoader for this control
					// starts with a new Locker and list.
					controlImageLoaders.Remove(control);
				}
			}
		}

		/// <summary>
		/// Adds ImageLoader to collection.
		/// </summary>
		/// <param name="loader">ImageLoader to add.</param>
		internal static void AddImageLoader(ImageLoaderBase loader)
		{
			if (loader.invokeControl == null)
			{
				throw new ArgumentException("loader.invokeControl is null", "loader");
			}

			ImageLoadersInfo imageLoadersInfo;
			
			// The first loader for a control creates its ImageLoadersInfo, and later loaders for
			// the same control share it and its Locker.
			if (!controlImageLoaders.TryGetValue(loader.invokeControl, out imageLoadersInfo))
			{
				imageLoadersInfo = new ImageLoadersInfo();
				
				controlImageLoaders.Add(loader.invokeControl, imageLoadersInfo);
			}
			
			Locker locker = imageLoadersInfo.Locker;
			
			imageLoaderLocker.Add(loader, locker);
			List<ImageLoaderBase> imageLoaders = imageLoadersInfo.ListOfLoaders;

			lock(imageLoaders)
			{
				imageLoaders.Add(loader);
			}
		}

		/// <summary>
		/// Removes ImageLoader from global collection.
		/// </summary>
		/// <param name="loader">ImageLoader to remove.</param>
		internal static void RemoveImageLoader(ImageLoaderBase loader)
		{
			if (loader.invokeControl == null)
			{
				throw new ArgumentException("loader.invokeControl is null", "loader");
			}

			ImageLoadersInfo imageLoadersInfo;
			
			if (controlImageLoaders.TryGetValue(loader.invokeControl, out imageLoadersInfo))
			{
				bool carryOn;
				List<ImageLoaderBase> imageLoaders;
				
				lock(imageLoadersInfo.Locker)
				{
					// A loader is removed only once it has no images left to load. Otherwise it
					// stays registered, both in the list and in imageLoaderLocker.
					carryOn = loader.imagesNotLoadedYet.Count == 0;
					imageLoaders = imageLoadersInfo.ListOfLoaders;
					
					lock(imageLoaders)
					{
						if (carryOn)
						{
							imageLoaderLocker.Remove(loader);
							imageLoaders.Remove(loader);
						}
						
						// Once the last loader has left, the control's entry is dropped, and the
						// next AddImageLoader creates a fresh ImageLoadersInfo.
						if (imageLoaders.Count == 0)
						{
							controlImageLoaders.Remove(loader.invokeControl);
						}
					}
				}
			}
		}

		#endregion
	}
	
	/// <remarks>
	/// Represents a pair of (locker, ListOfLoaders).
	/// </remarks>
	internal class ImageLoadersInfo
	{
		/// <summary>
		/// Each control gets its own Locker and list, created together with the ImageLoadersInfo
		/// and never replaced.
		/// </summary>
		Locker _locker= new Locker();
		List<ImageLoaderBase> _list = new List<ImageLoaderBase>();
		
		internal ImageLoadersInfo()
		{
		}
		
		#region clsMember
		#region clsProperties
		
		/// <summary>
		/// Locker for image loaders.
		/// </summary>
		/// <remarks>
		/// Used for preventing collisions while modifying image loaders.
		/// </remarks>
		internal Locker Locker
		{
			get { return _locker; }
		}
		
		/// <summary>
		/// Collection of ImageLoaders.
		/// </summary>
		internal List<ImageLoaderBase> ListOfLoaders
		{
			get { return _list; }
		}
		#endregion
		#endregion
	}
}
