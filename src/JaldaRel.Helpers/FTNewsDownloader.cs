/*
 * Fetches an XML banner list on a thread-pool thread and turns it into images with link targets
 * and titles. DownloadMetadata queues the work; the callback loads the document, downloads each
 * ad's image through DownloadImage, which passes the bytes through a per-user isolated storage
 * file via AddImageToStore, and appends an FTAdStruct to imageList. Once every ad is handled,
 * OnDataReceived is raised on that pool thread with the whole collection. Network and parse errors
 * are logged and end the run without raising the event.
 */
using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.IO;
using System.IO.IsolatedStorage;
using System.Net;
using System.Threading;
using System.Xml;
using JaldaRel.CustomUI;
using JaldaRel.Log;


namespace JaldaRel.Helpers
{
    public class FTNewsDownloader : IDisposable
    {
        /// <summary>
        /// One WebClient serves the metadata request and every image download, and is released in
        /// Dispose.
        /// </summary>
        private readonly WebClient webClient;
        private string _fileName;
        /// <summary>
        /// This class only ever adds to the list, so a second DownloadMetadata run delivers the
        /// earlier ads again along with the new ones.
        /// </summary>
        private readonly Collection<FTAdStruct> imageList;

        public delegate void DataReceivedDlg(object sender, NewsDownloaderEventArgs e);

        /// <summary>
        /// Invoked directly from the worker thread: subscribe before calling DownloadMetadata, and
        /// marshal to the UI thread in handlers that touch controls.
        /// </summary>
        public event DataReceivedDlg OnDataReceived;

        public FTNewsDownloader()
        {
            webClient = new WebClient();
            imageList = new Collection<FTAdStruct>();
        }

        public void DownloadMetadata(string url)
        {
            // Returns at once; the result arrives later through OnDataReceived.
            ThreadPool.QueueUserWorkItem(DownloadMetadataCallback, url);
        }

        private void DownloadMetadataCallback(object _url)
        {
            string url = _url.ToString();

            if (string.IsNullOrEmpty(_fileName))
            {
                _fileName = url;
            }

            try
            {
                Uri xmlPath = new Uri(url, UriKind.Absolute);
                Stream xmlStream = webClient.OpenRead(xmlPath);
                using (xmlStream)
                {
                    XmlDocument xmlData = new XmlDocument();
                    // A null resolver stops the loader from fetching external DTDs or entities
                    // referenced by the downloaded XML.
                    xmlData.XmlResolver = null;
                    if (xmlStream != null)
                    {
                        xmlData.Load(xmlStream);
                        // Matches only a root element named Ads; its direct children are the ad
                        // entries, whatever their element names.
                        XmlNode ads = xmlData.SelectSingleNode("Ads");
                        if (ads != null)
                        {
                            foreach (XmlNode ad in ads.ChildNodes)
                            {
                                // Entries without a non-empty imageURL attribute are skipped;
                                // targetURL and title are optional and stay empty strings when
                                // absent.
                                if (ad.Attributes != null && ad.Attributes["imageURL"] != null && !string.IsNullOrEmpty(ad.Attributes["imageURL"].Value))
                                {
                                    string link = ad.Attributes["imageURL"].Value;
                                    MemoryStream ms = DownloadImage(link);
                                    if (ms != null)
                                    {
                                        // Image.FromStream needs its stream to stay open for the
                                        // image's lifetime, so ms is not disposed here.
                                        FTAdStruct imageStruct = new FTAdStruct
                                        {
                                            Image = Image.FromStream(ms),
                                            URL = string.Empty,
                                            Title = string.Empty
                                        };
                                        if (ad.Attributes["targetURL"] != null && !string.IsNullOrEmpty(ad.Attributes["targetURL"].Value))
                                        {
                                            imageStruct.URL = ad.Attributes["targetURL"].Value;
                                        }
                                        if (ad.Attributes["title"] != null && !string.IsNullOrEmpty(ad.Attributes["title"].Value))
                                        {
                                            imageStruct.Title = ad.Attributes["title"].Value;
                                        }
                                        imageList.Add(imageStruct);
                                    }
                                }
                            }
                            NewsDownloaderEventArgs eventArgs = new NewsDownloaderEventArgs(imageList);
                            OnDataReceived(this, eventArgs);

                        }
                        else
                        {
                            FTLog.Debug("Banners metadata invalid.", false);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                FTLog.Debug($"Error downloading banners: {ex.Message}", false);
            }
        }

        private MemoryStream DownloadImage(string url)
        {
            Uri link = new Uri(url, UriKind.Absolute);
            Stream stream = webClient.OpenRead(link);
            // ms collects the raw download, while output is what gets returned, replaced by the
            // cached copy once the stream has been read.
            MemoryStream ms = new MemoryStream();
            MemoryStream output = new MemoryStream();
            byte[] buffer = new byte[32768];
            if (stream != null)
            {
                using (BinaryReader br = new BinaryReader(stream))
                {
                    BinaryWriter bw = new BinaryWriter(ms);
                    while (true)
                    {
                        int bytesRead = br.Read(buffer, 0, buffer.Length);
                        if (bytesRead <= 0)
                            break;
                        bw.Write(buffer, 0, bytesRead);
                        bw.Flush();
                    }
                    // The cache file name is the last path segment, so a URL path ending in
                    // /banners/top.png is stored as top.png, and two URLs with the same final
                    // segment overwrite each other.
                    output = AddImageToStore(Path.GetFileName(link.LocalPath), ms);
                    bw.Close();
                }
            }
            if (stream != null)
            {
                stream.Close();
            }
            return output;
        }

        private static MemoryStream AddImageToStore(string fileName, MemoryStream imageStream)
        {
            
            try
            {
                // The store is scoped to the current user and this assembly.
                IsolatedStorageFile isoFile = IsolatedStorageFile.GetUserStoreForAssembly();
                // FileMode.Create truncates an existing file of the same name.
                IsolatedStorageFileStream isoStream = new IsolatedStorageFileStream(
                        fileName,
                        FileMode.Create,
                        FileAccess.Write,
                        isoFile);
                using (isoStream)
                {
                    // WriteTo copies the whole buffer regardless of Position, which sits at the
                    // end after DownloadImage's writes, so no rewind is needed first.
                    imageStream.WriteTo(isoStream);
                    isoStream.Flush();
                }

                // Reading the file back produces a fresh stream that is independent of
                // imageStream.
                IsolatedStorageFileStream outFile = new IsolatedStorageFileStream(
                        fileName,
                        FileMode.Open,
                        FileAccess.Read,
                        isoFile);
                MemoryStream ms = new MemoryStream();
                byte[] buffer = new byte[32768];
                using (BinaryReader br = new BinaryReader(outFile))
                {
                    BinaryWriter bw = new BinaryWriter(ms);
                    while (true)
                    {
                        int bytesRead = br.Read(buffer, 0, buffer.Length);
                        if (bytesRead <= 0)
                            break;
                        bw.Write(buffer, 0, bytesRead);
                        bw.Flush();
                    }
                }
                outFile.Close();
                isoFile.Close();
                // The copy is read from its start, as Image.FromStream expects.
                ms.Position = 0;
                return ms;
            }
            catch (Exception ex)
            {
                // An image that cannot be cached is still shown from what was downloaded.
                FTLog.Debug($"Error caching banner image: {ex.Message}", false);
                imageStream.Position = 0;
                return imageStream;
            }

        }

        /// <summary>
        /// Returns the live collection rather than a copy, so a caller's changes are seen by later
        /// runs and by event handlers.
        /// </summary>
        public Collection<FTAdStruct> GetImagesList()
        {
            return imageList;
        }

        public void Dispose()
        {
            if (webClient != null) webClient.Dispose();
        }
    }

    /// <summary>
    /// Carries the same collection object as imageList, so it keeps growing if DownloadMetadata
    /// runs again.
    /// </summary>
    public class NewsDownloaderEventArgs : EventArgs
    {
        public Collection<FTAdStruct> ImageList { get; set; }
        public NewsDownloaderEventArgs(Collection<FTAdStruct> imageList)
        {
            ImageList = imageList;
        }
    }
}
