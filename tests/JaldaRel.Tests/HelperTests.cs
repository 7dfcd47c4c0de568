/*
 * Tests the small helper classes one area at a time. The areas are registry access, MAPI error
 * mapping and logging, downloading the news list and its images from a local HTTP server, and
 * conversions of times, strings, names and codes. The tests touch real machine state: registry
 * keys in both hives, a new log folder, a loopback port and the process-wide default proxy. They
 * put back or remove the registry keys and values they change.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Threading;
using JaldaRel.Helpers;
using JaldaRel.Log;
using Microsoft.Win32;
using Xunit;

namespace JaldaRel.Tests
{
    /// <summary>The small helpers of 004 (and 003's MAPI error parser).</summary>
    public class HelperTests
    {
        [Fact]
        public void RegistryValuesAreReadWrittenAndDeletedInBothHives()
        {
            var key = @"Software\JaldaRelTests\" + Guid.NewGuid().ToString("N");
            // Hive 1 means the current user and 2 the local machine, matching the key made and
            // deleted around each pass; writing under the local machine needs an elevated run on
            // Windows.
            foreach (short hive in new short[] { 1, 2 })
            {
                (hive == 1 ? Registry.CurrentUser : Registry.LocalMachine).CreateSubKey(key).Close();
                object value = "stored";
                // The helpers report failure as false rather than throwing, as the reads and
                // writes on a missing subkey below show.
                Assert.True(RegistryHelper.WriteRegistryValue(hive, key, "Name", ref value));
                object read = null;
                Assert.True(RegistryHelper.ReadRegistryValue(hive, key, "Name", ref read));
                Assert.Equal("stored", read);
                // Given a value name, DeleteRegistryKey removes that value and not the key: the
                // next read fails, while the key itself is deleted only at the end of the pass.
                Assert.True(RegistryHelper.DeleteRegistryKey(hive, key, "Name"));
                read = null;
                Assert.False(RegistryHelper.ReadRegistryValue(hive, key, "Name", ref read));
                Assert.False(RegistryHelper.ReadRegistryValue(hive, key + @"\missing", "Name", ref read));
                // Writing under a missing subkey fails rather than creating the subkey.
                Assert.False(RegistryHelper.WriteRegistryValue(hive, key + @"\missing", "Name", ref value));
                (hive == 1 ? Registry.CurrentUser : Registry.LocalMachine).DeleteSubKeyTree(key);
            }

            using (var mail = Registry.CurrentUser.CreateSubKey(@"Software\Clients\Mail"))
            {
                // The current default value of Software\Clients\Mail is saved and put back
                // afterwards, or deleted if there was none. OutlookFound is true for the first
                // name set and false for the other.
                var before = mail.GetValue("");
                mail.SetValue("", "Microsoft Outlook");
                Assert.True(RegistryHelper.OutlookFound());
                mail.SetValue("", "Other Mail");
                Assert.False(RegistryHelper.OutlookFound());
                if (before == null) mail.DeleteValue(""); else mail.SetValue("", before);
            }
        }

        [Fact]
        public void MapiErrorsAreMappedAndLogged()
        {
            // The message mimics MAPI error text with Error: and Component: lines, and its HResult
            // is what GetMAPIError maps back to the enum.
            var pathError = new COMException("Error in MAPI call: x\nError: path is bad\nComponent: y\nulContext: 1", (int)MAPIErrorsProvider.MAPIErrorsEnum.PathNotValid);
            Assert.Equal(MAPIErrorsProvider.MAPIErrorsEnum.PathNotValid, MAPIErrorsProvider.GetMAPIError(pathError));
            Assert.True(MAPIErrorsProvider.StoreNotAccessible(pathError));
            Assert.False(MAPIErrorsProvider.StoreNotAccessible(new COMException("x", (int)MAPIErrorsProvider.MAPIErrorsEnum.IncorrectPath)));
            // The Error: line is kept through its newline; text without the marker comes back
            // whole.
            Assert.Equal("Error: path is bad\n", MAPIErrorsProvider.GetMAPIErrorMsg(pathError));
            Assert.Equal("no marker", MAPIErrorsProvider.GetMAPIErrorMsg("no marker"));

            var folder = TestPaths.NewFolder();
            // The log goes to a fresh folder as mapi_*.log, and FlushAndDispose runs before the
            // read so the entry is in the file.
            FTLog.Configure(folder, "mapi", 0, 0);
            MAPIErrorsProvider.LogMapiError(pathError, "/mail/a.pst", true);
            FTLog.FlushAndDispose();
            Trace.Listeners.Clear();
            var log = File.ReadAllText(Directory.GetFiles(folder, "mapi_*.log").Single());
            Assert.Contains("The store path is not valid: /mail/a.pst", log);

            // 268828929 is 0x10060101. The number after ulContext is returned only when an Error:
            // marker comes before it; a missing marker or a non-number gives 0.
            Assert.Equal(0x10060101, StoreProvider.MAPIErrorsProvider.ParseErrorCode("Error: x\nulContext 268828929"));
            Assert.Equal(0, StoreProvider.MAPIErrorsProvider.ParseErrorCode("ulContext 268828929"));
            Assert.Equal(0, StoreProvider.MAPIErrorsProvider.ParseErrorCode("Error: x ulContext none"));
            // 268829188 is 0x10060204, which counts as an inaccessible store, while 805700609, or
            // 0x30060401, does not.
            Assert.True(StoreProvider.MAPIErrorsProvider.StoreNotAccessible("Error: x\nulContext 268829188"));
            Assert.False(StoreProvider.MAPIErrorsProvider.StoreNotAccessible("Error: x\nulContext 805700609"));
            // This parser cuts from Error: up to Component: and keeps the trailing space; a marker
            // at the very start of the text gives an empty string.
            Assert.Equal("Error: bad ", StoreProvider.MAPIErrorsProvider.GetMAPIErrorMsg("x Error: bad Component: y"));
            Assert.Equal("", StoreProvider.MAPIErrorsProvider.GetMAPIErrorMsg("Error: at the start"));
        }

        [Fact]
        public void NewsAreDownloadedWithTheirImages()
        {
            // Binding to port 0 lets the system pick a free port, which is released at once so the
            // HttpListener can take it.
            var free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            int port = ((IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();
            var prefix = "http://127.0.0.1:" + port + "/";
            byte[] png;
            using (var bitmap = new Bitmap(3, 2))
            using (var stream = new MemoryStream())
            {
                bitmap.Save(stream, ImageFormat.Png);
                png = stream.ToArray();
            }
            var listener = new HttpListener();
            listener.Prefixes.Add(prefix);
            listener.Start();
            // The background server answers ads.xml with one Ad pointing at ad.png on the same
            // server, and any other path with the 3 by 2 PNG. Errors, including GetContext failing
            // once the listener stops, are swallowed.
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    try
                    {
                        var context = listener.GetContext();
                        var body = context.Request.Url.AbsolutePath == "/ads.xml"
                            ? System.Text.Encoding.UTF8.GetBytes("<Ads><Ad imageURL=\"" + prefix + "ad.png\" targetURL=\"http://example.com/\" title=\"Offer\" /></Ads>")
                            : png;
                        context.Response.OutputStream.Write(body, 0, body.Length);
                        context.Response.Close();
                    }
                    catch (Exception)
                    {
                    }
                }
            }) { IsBackground = true }.Start();

            // The local server is reached directly, whatever proxy the machine sets.
            WebRequest.DefaultWebProxy = null;
            using (var downloader = new FTNewsDownloader())
            {
                var received = new ManualResetEvent(false);
                NewsDownloaderEventArgs args = null;
                // The result comes through the event, possibly on another thread, so the test
                // waits up to 20 seconds for it before reading args.
                downloader.OnDataReceived += (s, e) => { args = e; received.Set(); };
                downloader.DownloadMetadata(prefix + "ads.xml");
                Assert.True(received.WaitOne(20000));
                var ad = args.ImageList.Single();
                Assert.Equal("http://example.com/", ad.URL);
                Assert.Equal("Offer", ad.Title);
                Assert.Equal(new Size(3, 2), ad.Image.Size);
                // GetImagesList returns the same list instance that the event carried.
                Assert.Same(args.ImageList, downloader.GetImagesList());
            }
            listener.Stop();
        }

        [Fact]
        public void TimesTextsNamesAndCodesAreConverted()
        {
            // HHmm is read as a time today; an hour of 24 or a minute of 60 throws
            // ArgumentOutOfRangeException rather than rolling over.
            Assert.Equal(new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 14, 5, 0), SystemTime.ParseMilitaryTime("1405"));
            Assert.Throws<ArgumentOutOfRangeException>(() => SystemTime.ParseMilitaryTime("2400"));
            Assert.Throws<ArgumentOutOfRangeException>(() => SystemTime.ParseMilitaryTime("1260"));
            // The reverse turns a 12-hour time into HHmm, so 2:05 PM gives 1405; text that is not
            // a time throws FormatException.
            Assert.Equal("1405", SystemTime.ToMilitaryStringTime("2:05 PM"));
            Assert.Throws<FormatException>(() => SystemTime.ToMilitaryStringTime("not a time"));
            Assert.Equal(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern, SystemTime.GetSystemTimeFormat(SystemTime.TimeFormat.LongDate));

            // The last n characters are kept behind two dots, so abcdef with 3 gives ..def; a
            // string that is already n long comes back unchanged.
            Assert.Equal("..def", StringWrap.TruncateString("abcdef", 3));
            Assert.Equal("abc", StringWrap.TruncateString("abc", 3));
            using (var font = new Font(FontFamily.GenericSansSerif, 10))
            {
                var text = "a fairly long line of text";
                // ShortenString keeps a tail of the text; when a Graphics is given, the result
                // measures at most 60 in that font.
                var shortened = StringWrap.ShortenString(text, 60, font);
                Assert.True(shortened.Length < text.Length && text.EndsWith(shortened));
                using (var bitmap = new Bitmap(10, 10))
                using (var g = Graphics.FromImage(bitmap))
                {
                    Assert.True(StringWrap.MeasureString(g, text, font).Width > StringWrap.MeasureString(g, "a", font).Width);
                    Assert.True(g.MeasureString(StringWrap.ShortenString(text, 60, font, g), font).Width <= 60);
                }
            }

            // The first free number is appended: A and A1 are taken, so A2 comes back, while a
            // name not yet taken comes back as it is.
            Assert.Equal("A2", NameHelper.GetIndexedName("A", new System.Collections.Generic.List<string> { "A", "A1" }));
            Assert.Equal("B", NameHelper.GetIndexedName("B", new System.Collections.Generic.List<string> { "A" }));

            // Each input character becomes two output characters: two for B and four for ac.
            Assert.Equal("0000", FTEncryption.EncryptActCode("ac"));
            Assert.Equal("03", FTEncryption.EncryptActCode("B"));
            // Encrypt changes the text, and Decrypt with the same key gives the original back.
            var sealedText = FTEncryption.Encrypt("pass word", "KEY12345");
            Assert.NotEqual("pass word", sealedText);
            Assert.Equal("pass word", FTEncryption.Decrypt(sealedText, "KEY12345"));

            // These expect an empty organization name and a trial activation, so their results
            // depend on the machine the tests run on.
            Assert.Equal("", WindowsManagement.GetWindowsOrganization());
            Assert.Equal(Activationstatus.Trial, ProductLicensing.ActivationStatus());
        }
    }
}
