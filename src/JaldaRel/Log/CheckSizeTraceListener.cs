/*
 * A file trace listener that keeps its log file bounded. Each write is serialized by a lock. On
 * the first write, and on every hundredth write after that, the listener checks the file's size.
 * Once the file reaches the limit, the listener has FTLog.LogLengthExceededAction cut it down to
 * the truncate size before the line is written.
 */
using System.Diagnostics;
using System.IO;
using JaldaRel.Log;

namespace JaldaRel.Log
{
    public class CheckSizeTraceListener : DefaultTraceListener
    {
        private readonly long logSizeLimit;
        private readonly long truncateToSize;
        private int counter;
        private object lockIt = new object();

        public CheckSizeTraceListener(string aName, string fileName, int TruncateWhenExceed, int TruncateLogsTo)
            : base()
        {
            this.Name = aName;
            base.LogFileName = fileName;
            // Sizes are in KB, multiplied as long so that large limits do not overflow.
            this.logSizeLimit = TruncateWhenExceed * 1024L;//1024=in bytes
            this.truncateToSize = TruncateLogsTo * 1024L;
            this.counter = 0;
        }

        public override void WriteLine(string message)
        {
            // The lock makes the counter update, the possible truncation and the write one step
            // across threads.
            lock (lockIt)
            {
                CheckLogLengthExceededAndAct();
                base.WriteLine(message);
            }
        }

        private void CheckLogLengthExceededAndAct()
        {
            try
            {
                // The counter starts at 0, so the first write checks. Resetting to 1 and counting
                // up to 100 puts the next check 100 writes later, for example on writes 1, 101 and
                // 201.
                if ((counter % 100) == 0)
                {
                    counter = 1;

                    if (File.Exists(base.LogFileName))
                    {
                        FileInfo fileInfo = new FileInfo(base.LogFileName);
                        // The test uses >=, so a file exactly at the limit is also truncated.
                        if (fileInfo.Length >= logSizeLimit)
                        { FTLog.LogLengthExceededAction(fileInfo, truncateToSize); }
                    }
                }
                else
                {
                    counter++;
                }
            }
            catch { }
        }

    }
}
