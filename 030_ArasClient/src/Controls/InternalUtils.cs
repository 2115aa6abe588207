/*
 * Static helpers for the client controls. They load images through a process-wide byte cache and
 * convert colors, dates and numbers to and from strings. GetImageA looks an image up by absolute
 * URL in s_hImages. On a miss it fills the cache from an embedded resource or a web request
 * through _readImageFromStream, then decodes a copy of the cached bytes. GetImageR and
 * GetImageFromCacheR first resolve a relative path against the assembly's location, and the latter
 * never fetches. Number parsing tries the given culture before the invariant culture and falls
 * back from decimal to double.
 */
using System;
using System.IO;
using System.Net;
using System.Collections;
using System.Drawing;
using System.Drawing.Imaging;
using System.Reflection;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Globalization;
using System.Xml.Serialization;
using System.Security.Cryptography;
using Aras.Net;
using Aras.Client.Controls;


namespace Aras.Client.Controls
{
	public static class InternalUtils
	{
        public static readonly Uri ApplicationBaseUri = new Uri(Assembly.GetExecutingAssembly().CodeBase);
        internal const int BUFFER_SIZE = 1024;

        /// <summary>
        /// Web images cache
        /// </summary>
        static Dictionary<string, byte[]> s_hImages = new Dictionary<string,byte[]>();

        /// <summary>
        /// Every read and write of s_hImages takes a lock on the dictionary itself, so loads from
        /// several threads see a consistent cache.
        /// </summary>
        private static bool _tryGetCachedImage(string url, out byte[] data)
        {
            lock (s_hImages)
            {
                return s_hImages.TryGetValue(url, out data);
            }
        }

        /// <summary>
        /// Returns null for a null or blank path and on any failed fetch or decode. Otherwise it
        /// returns a new Bitmap that the caller owns.
        /// </summary>
        public static Image GetImageA(string absolutePath)
		{
            if (string.IsNullOrEmpty(absolutePath))
            {
                return null;
            }

            // The trimmed text is the cache key, so " a.gif" and "a.gif" share one entry.
            string url = absolutePath.Trim();
            if (string.IsNullOrEmpty(url))
            {
                return null;
            }

            byte[] data;
            Image myImage = null;
			if (!_tryGetCachedImage(url, out data))
			{
                // Embedded resources take precedence; the network is used only when no resource
                // matches the URL.
                Stream resourceStream = EmbeddedResourceImage.GetResourceImage(url);
                if (resourceStream == null)
                {
                    string requestUrl = url;
                    if (url.StartsWith("vault:///?fileId=", StringComparison.OrdinalIgnoreCase))
                    {
                        string fileId = url.Remove(0, "vault:///?fileId=".Length);
                        requestUrl = InnovatorUser.Current.ISConnection.getFileUrl(fileId, Aras.IOM.UrlType.SecurityToken);
                    }

                    Uri uri = new Uri(requestUrl);
                    ICookieContainerProvider cookieContainerProvider = CookieContainerProviderFactory.GetContextBasedCookieContainerProvider(uri);
                    WebRequest request = ApplicationRequestProvider.Instance.GetWebRequest(uri, cookieContainerProvider);

                    try
                    {
                        using (WebResponse serverResponse = request.GetResponse())
                        {
                            Stream serverStream = serverResponse.GetResponseStream();
                            // A response with unknown length (ContentLength of -1) makes
                            // _readImageFromStream return false, so the method gives null without
                            // caching anything.
                            if (!_readImageFromStream(serverStream, serverResponse.ContentLength, url))
                            {
                                //Error reading stream.
                                return null;
                            }
                        }
                    }
                    catch (ProtocolViolationException)
                    {
                    }
                    catch (WebException exc)
                    {
                        if (exc.Response != null)
                        {
                            HttpWebResponse serverResp = (HttpWebResponse)exc.Response;

                            // On a 404, the embedded not-found image is substituted. The block at
                            // 169 reads it and caches it under the requested URL, so later calls
                            // for that URL get the substitute without another request.
                            if (HttpStatusCode.NotFound == serverResp.StatusCode)
                            {
                                resourceStream = Assembly.GetExecutingAssembly().GetManifestResourceStream("Aras.Client.Controls.ImageLoader.404.gif");
                            }
                        }
                    }
                    catch (InvalidOperationException)
                    {
                    }
                }

                if (resourceStream != null)
                {
                    if (!_readImageFromStream(resourceStream, resourceStream.Length, url))
                    {
                        //Error reading stream.
                        return null;
                    }
                }
				// Re-reads the cache, because _readImageFromStream stores the bytes rather than
				// returning them.
				_tryGetCachedImage(url, out data);
			}

            if (data!=null)
            {
                // Decodes from a private copy so that the stream never wraps the cached array.
                byte[] res = new byte[data.Length];
                if (res != null)
                {
                    data.CopyTo(res, 0);
                    using (Stream imgStream = new MemoryStream(res))
                    {
                        try
                        {
                            using (Image img = Image.FromStream(imgStream))
                            {
                                // Image.FromStream needs its stream open for the image's lifetime.
                                // Copying into a Bitmap lets both the stream and the decoded image
                                // be disposed here.
                                myImage = new Bitmap(img);
                            }
                        }
                        catch (ArgumentException)
                        {
                            // Undecodable bytes, such as the empty array cached for a zero-length
                            // response, are dropped so a later call fetches again.
                            lock (s_hImages)
                            {
                                s_hImages.Remove(url);
                            }
                        }
                    }
                }
            }

			return myImage;
		}

        /// <summary>
        /// Reads exactly length bytes into a new buffer and caches it under url. Returns false only
        /// for a negative length. The stream is closed on every path, including exceptions.
        /// </summary>
        private static bool _readImageFromStream(Stream s, long length, string url)
        {
            try
            {
                int bufferLen = (int)length;
                if (bufferLen >= 0)
                {
                    byte[] byteBuffer = new byte[bufferLen];
                    int pos = 0;

                    int bytesRead;
                    // Read may return fewer bytes than asked, so the loop continues until the
                    // buffer is full. If the stream ends early, the unread tail stays zero-filled
                    // and is still cached.
                    while (bufferLen > 0)
                    {
                        bytesRead = s.Read(byteBuffer, pos, bufferLen);
                        if (bytesRead == 0) break;
                        pos += bytesRead;
                        bufferLen -= bytesRead;
                    }

                    lock (s_hImages)
                    {
                        // The first stored entry wins. If two threads load the same URL, the later
                        // bytes are discarded.
                        if (!s_hImages.ContainsKey(url))
                        {
                            s_hImages.Add(url, byteBuffer);
                        }
                    }
                    return true;
                }
                return false;
            }
            finally
            {
                s.Close();
            }
        }

        /// <summary>
        /// Null or blank input gives null. Otherwise the path is resolved against
        /// ApplicationBaseUri and loaded by GetImageA, which may fetch.
        /// </summary>
        internal static Image GetImageR(string relativePath)
		{
			if (relativePath == null)
			{
				return null;
			}
			relativePath = relativePath.Trim();
			if (relativePath.Length == 0)
			{
				return null;
			}
            Uri absoluteUri = new Uri(ApplicationBaseUri, relativePath);
            string absoluteUrl = absoluteUri.AbsoluteUri;
            return GetImageA(absoluteUrl);
		}

		/// <summary>
		/// Resolves like GetImageR but only consults the cache. It returns null on a miss and never
		/// starts a fetch.
		/// </summary>
		internal static Image GetImageFromCacheR(string relativePath)
		{
            if (relativePath == null)
            {
                return null;
            }
            relativePath = relativePath.Trim();
            if (relativePath.Length == 0)
            {
                return null;
            }
            Uri absoluteUri = new Uri(ApplicationBaseUri, relativePath);
            string absoluteUrl = absoluteUri.AbsoluteUri;
			Image myImage = null;

            byte[] data;
			if (_tryGetCachedImage(absoluteUrl, out data))
			{
                byte[] res = new byte[data.Length];
                data.CopyTo(res, 0);
                using (Stream imgStream = new MemoryStream(res))
                {
                    try
                    {
                        using (Image img = Image.FromStream(imgStream))
                        {
                            myImage = new Bitmap(img);
                        }
                    }
                    catch (ArgumentException)
                    {
                        lock (s_hImages)
                        {
                            s_hImages.Remove(absoluteUrl);
                        }
                    }
                }
			}
			return myImage;
		}

        /// <summary>
		/// Convert the HTML String (#ff00ff or ff00ff) to Color
		/// <example>Color = StringToColor("#ff00ff");</example>
		/// </summary>
		/// <param name="paramValue">String with color in HEX format or Code Name</param>
		/// <returns>Color</returns>
		public static Color StringToColor(string paramValue)
		{
            if (string.IsNullOrEmpty(paramValue))
            {
                return Color.Black;
            }
            // The '#' is stripped only when the text is exactly 7 characters. "#ff00f" therefore
            // keeps its '#', fails hex parsing on "#f" and falls through to Color.FromName.
            if (paramValue.Length == 7 && paramValue.StartsWith("#", StringComparison.OrdinalIgnoreCase))
            {
                paramValue = paramValue.Substring(1);
            }
            Color color;

			// Six characters are read as hex pairs, so "ff8000" gives r=255, g=128, b=0. Non-hex
			// text of that length, such as a six-letter color name, is caught and resolved by
			// name.
			if (paramValue.Length == 6)
			{
				try
				{
					int r = Int32.Parse(paramValue.Substring(0, 2), NumberStyles.HexNumber, NumberFormatInfo.InvariantInfo);
					int g = Int32.Parse(paramValue.Substring(2, 2), NumberStyles.HexNumber, NumberFormatInfo.InvariantInfo);
					int b = Int32.Parse(paramValue.Substring(4, 2), NumberStyles.HexNumber, NumberFormatInfo.InvariantInfo);
					color = Color.FromArgb(r, g, b);
				}
				catch (System.FormatException)
				{
					color = Color.FromName(paramValue);
				}
			}
			else
			{
				color = Color.FromName(paramValue);
			}
			return color;
		}

		/// <summary>
		/// Converts String date and java-format (e.g. MM/dd/yyyy) to Date
		/// </summary>
		/// <param name="dt">Date in string format</param>
		/// <param name="javaDateTimeFormat">String with java-date-time format</param>
		/// <returns>DateTime object</returns>
		public static DateTime String2DateTimeJ(string dt, string javaDateTimeFormat)
		{
			string _format;

			if (javaDateTimeFormat == null)
			{
				throw new ArgumentNullException("javaDateTimeFormat");
			}
			if (dt == null)
			{
				throw new ArgumentException("date is NULL");
			}
			dt = dt.Trim();
			if (dt.Length == 0)
			{
				throw new ArgumentException("date is empty");
			}

            //Converts java-date-time-format to .NET 
            _format = javaDateTimeFormat.Replace("a", "tt").Replace("E", "dddd");

            // The Java letters 'a' and 'E' become "tt" and "dddd", so "MM/dd/yyyy hh:mm a" becomes
            // "MM/dd/yyyy hh:mm tt". The result is set as every date and time pattern, and
            // DateTime.Parse then throws FormatException if the text still cannot be read.
            DateTimeFormatInfo dateFormat = new DateTimeFormatInfo();
            dateFormat.FullDateTimePattern = _format;
            dateFormat.LongDatePattern = _format;
            dateFormat.ShortDatePattern = _format;
            dateFormat.LongTimePattern = _format;
            dateFormat.ShortTimePattern = _format;

            // returns
			return DateTime.Parse(dt, dateFormat);
		}

        /// <summary>
        /// Returns DateTime.MinValue when every attempt fails, so callers test against that value.
        /// The optional flag may be omitted, which gives false.
        /// </summary>
        public static DateTime ParseToDate(string si, string sp, CultureInfo ci, [Optional] bool forceSpecialIso8601FormatFirst)
        {
            // Null or empty patterns default to month/day/year. Other patterns get the same Java
            // letter mapping as String2DateTimeJ.
            if (string.IsNullOrEmpty(sp))
            {
                sp = "MM/dd/yyyy";
            }
            else
            {
                sp = sp.Replace("a", "tt");
                sp = sp.Replace("E", "dddd");
            }

            DateTimeFormatInfo dtfi;

            if (ci != null && ci.DateTimeFormat != null)
            {
                // The culture's format info is cloned so the patterns can be overwritten on a
                // writable copy without changing the shared culture.
                dtfi = (DateTimeFormatInfo)ci.DateTimeFormat.Clone();
            }
            else
            {
                dtfi = new DateTimeFormatInfo();
            }
            dtfi.FullDateTimePattern = sp;
            dtfi.LongDatePattern = sp;
            dtfi.ShortDatePattern = sp;
            dtfi.LongTimePattern = sp;
            dtfi.ShortTimePattern = sp;

            DateTime parseResult = DateTime.MinValue;

            // When requested, the exact ISO forms are tried first, with the zzz offset form (e.g.
            // "+02:00") before the form without an offset. Whitespace around the value is allowed.
            if (forceSpecialIso8601FormatFirst)
            {
                //Try special chunky ISO8601 patterns, because they can not be parsed in most cases by regular .NET's methods
                bool isOk = DateTime.TryParseExact(si, ISO8601DatePtrnWithOffset, dtfi, DateTimeStyles.AllowWhiteSpaces, out parseResult);
				if (!isOk)
				{
					isOk = DateTime.TryParseExact(si, ISO8601DatePtrnWithoutOffset, dtfi, DateTimeStyles.AllowWhiteSpaces, out parseResult);
					if (!isOk)
					{
						parseResult = DateTime.MinValue;
					}
				}
            }

            // Still MinValue here means the ISO attempts were skipped or failed, so the general
            // culture-aware parse runs.
            if (parseResult == DateTime.MinValue)
            {
                //Try regular formats
                bool isOk = DateTime.TryParse(si, dtfi, DateTimeStyles.AllowWhiteSpaces, out parseResult);
                if (!isOk)
                {
                    parseResult = DateTime.MinValue;
                }
            }

            return parseResult;
        }

		public static string ParseFromDate(DateTime dt, string format, IFormatProvider formatProvider)
		{
			return dt.ToString(format, formatProvider);
		}

		/// <summary>
		/// Hashtable of cultures, that are created exactly on request and stored here
		/// </summary>
		static Hashtable locales = new Hashtable();

		internal const string ISO8601DatePtrnWithOffset = "yyyy-MM-ddTHH:mm:sszzz";
		internal const string ISO8601DatePtrnWithoutOffset = "yyyy-MM-ddTHH:mm:ss";

        /// <summary>
        /// Tries decimal parsing with NumberStyles.Number (group separators, no exponent) and then
        /// double parsing with NumberStyles.Float. "1e5" fails the first and passes the second.
        /// </summary>
        public static bool IsValueNumber(string val, string locale)
        {
            CultureInfo ci = locales[locale] as CultureInfo;
            if (ci == null)
            {
                try
                {
                    ci = CultureInfo.CreateSpecificCulture(locale);
                }
                catch (NullReferenceException)
                {
                    ci = CultureInfo.InvariantCulture;
                }
                catch (ArgumentException)
                {
                    ci = CultureInfo.InvariantCulture;
                }
                // Adding happens only after a lookup miss, so a name is stored once per cache.
                locales.Add(locale, ci);
            }

            decimal dd;
			bool valid = decimal.TryParse(val, NumberStyles.Number, ci.NumberFormat, out dd);

			if (!valid)
			{
				valid = isValueDouble(val, ci);
			}

			return valid;
        }

		internal static bool isValueDouble(string val, CultureInfo ci)
		{
			double dd;
			bool valid = double.TryParse(val, NumberStyles.Float, ci.NumberFormat, out dd);
			
			return valid;
		}

		internal static string parseFromDouble(double val, CultureInfo ci)
		{
			// A null culture formats with the invariant culture.
			string res = "";

			if (ci != null)
			{
				res = val.ToString(ci.NumberFormat);
			}
			else
			{
				res = val.ToString(CultureInfo.InvariantCulture.NumberFormat);
			}
			
			return res;
		}

		internal static string parseFromDecimal(decimal val, CultureInfo ci)
		{
			string res = "";

			if (ci != null)
			{
				res = val.ToString(ci.NumberFormat);
			}
			else
			{
				res = val.ToString(CultureInfo.InvariantCulture.NumberFormat);
			}
			
			return res;
		}

		/// <summary>
		/// Parse "string" value to "decimal" using specified localization settings
		/// </summary>
		/// <param name="valueToParse">String value - it may be a number in some format</param>
		/// <param name="ci">Culture settings</param>
		/// <returns>"Decimal" value - Number or the smallest decimal value if parse error</returns>
		public static decimal ParseToDecimal(string valueToParse, CultureInfo ci)
		{
			decimal retValue = (decimal)0;
			bool successfullyParsed = false;

			if (ci != null)
			{
				successfullyParsed = decimal.TryParse(valueToParse, NumberStyles.Number, ci.NumberFormat, out retValue);
			}
		
			if (!successfullyParsed)
			{
				successfullyParsed = decimal.TryParse(valueToParse, NumberStyles.Number, CultureInfo.InvariantCulture.NumberFormat, out retValue);
				if (!successfullyParsed)
				{
					// All 96 bits set, negative, with scale 0: the smallest decimal value,
					// returned as the failure marker.
					retValue = new Decimal(-1, -1, -1, true, 0);
				}
			}

			return retValue;
		}

		/// <summary>
		/// Parse "string" value to "string" using specified localization settings
		/// </summary>
		/// <param name="valueToParse">String value that has to be parsed</param>
		/// <param name="sourceInfo">Culture settings to parse from</param>
		/// <param name="targetInfo">Culture settings to parse to</param>
		/// <returns>Parsed "String"</returns>
		public static string ParseNumber(string valueToParse, CultureInfo sourceInfo, CultureInfo targetInfo)
		{
			if (sourceInfo == null)
			{
				throw new ArgumentNullException("sourceInfo");
			}
			string retValue;
			decimal tempVal = new decimal(-1, -1, -1, true, 0);
			bool isValid = true;
			double doubleVal = double.MinValue;
			bool isValidDouble = false;

			// The source culture is tried first, then the invariant culture for text in the other
			// convention.
			bool successfullyParsed = decimal.TryParse(valueToParse, NumberStyles.Number, sourceInfo.NumberFormat, out tempVal);
			if (!successfullyParsed)
			{
				successfullyParsed = decimal.TryParse(valueToParse, NumberStyles.Number, CultureInfo.InvariantCulture.NumberFormat, out tempVal);
				
				if (!successfullyParsed)
				{
					isValid = false;
					isValidDouble = true;
					
					// The double fallback covers values beyond decimal's range, such as a 30-digit
					// integer. It still uses NumberStyles.Number, so exponents are not accepted
					// here.
					successfullyParsed = double.TryParse(valueToParse, NumberStyles.Number, sourceInfo.NumberFormat, out doubleVal);
					
					if (!successfullyParsed)
					{
						successfullyParsed = double.TryParse(valueToParse, NumberStyles.Number, CultureInfo.InvariantCulture.NumberFormat, out doubleVal);

						if (!successfullyParsed)
						{
							isValidDouble = false;
						}
					}
				}
			}

			// Decimal output keeps the parsed scale, so "1,50" from de-DE becomes "1.50", not
			// "1.5".
			if (isValid)
			{
				retValue = parseFromDecimal(tempVal, targetInfo);
			}
			else if (isValidDouble)
			{
				retValue = parseFromDouble(doubleVal, targetInfo);
			}
			else
			{
				retValue = valueToParse;
			}
		
			return retValue;
		}
	}
}
