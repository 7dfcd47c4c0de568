/*
 * Text-file trace listener that also exposes the path it was opened with.
 */
using System.Diagnostics;

namespace JaldaRel.Log
{
    /// <summary>
    /// 對應 TextWriterTraceListener 檔案輸出
    /// </summary>
    internal class FTTextWriterTraceListener: TextWriterTraceListener
    {
        public string FileName { get; private set; }

        /// <summary>
        /// 根據檔名初始化記錄Object
        /// </summary>
        public FTTextWriterTraceListener(string fileName)
            : base(fileName)
        {
            // Stores the path given to the base constructor, since the base class does not expose
            // it.
            FileName = fileName;
        }
   }
}
