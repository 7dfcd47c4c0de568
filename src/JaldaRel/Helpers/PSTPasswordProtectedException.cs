/*
 * Exception whose constructor reads its own message and sets a password-protected flag when the
 * number after the last "ulContext" token is one of two listed codes. The flag is worked out once,
 * at construction, and the public setter can override it later. Any exception while parsing is
 * logged, and the flag keeps its prior value, which starts as false.
 */
using System;
using System.Collections.Generic;

namespace JaldaRel.Helpers
{
    internal class PSTPasswordProtectedException : Exception
    {
        private bool isPasswordProtected = false;

        public bool PasswordProtected
        {
            get { return isPasswordProtected; }
            set { isPasswordProtected = value; }
        }

        public PSTPasswordProtectedException(string message)
            : base(message)
        {
            IsPstPasswordProtected(message);
        }
 
        /// <summary>
        /// 從給出的 Official Microsoft Exception Message 判斷是否為 Outlook 密碼保護檔
        /// </summary>
        private void IsPstPasswordProtected(string errMsg)
        {
            try
            {
                if (string.IsNullOrEmpty(errMsg))
                {
                    isPasswordProtected = false;
                    return;
                }
 
                // A match at index 0 also counts as not found, because the check below needs idx >
                // 0.
                int idx = errMsg.LastIndexOf("ulContext");

                string contextPart=string.Empty;
                if (idx > 0)
                {
                    contextPart = errMsg.Substring(idx);
                }
                else
                {
                    isPasswordProtected = false;
                    return;
                }

                string[] words;
                if (!string.IsNullOrEmpty(contextPart))
                {
                    // For a message ending in "ulContext 805700609 x", the split gives words[1] =
                    // "805700609". Doubled spaces give an empty words[1], so the parse fails and
                    // the flag stays false.
                    words = contextPart.Split(' ');
                }
                else
                {
                    isPasswordProtected = false;
                    return;
                }

                int contextCode = 0;
                if(words.Length>1)
                {
                    if(!int.TryParse(words[1], out contextCode))
                    {
                        isPasswordProtected = false;
                        return;
                    }
                }
                else
                {
                    isPasswordProtected = false;
                    return;
                }

                // Only these two codes mark the file as protected. Any other parsed number,
                // including zero or a negative one, leaves the flag false.
                List<int> passwordProtectedCodes = new List<int>() { 805700609, 805700610 };
                if (contextCode > 0 && passwordProtectedCodes.Contains(contextCode))
                {
                    isPasswordProtected = true;
                    return;
                }
                else
                {
                    isPasswordProtected = false;
                    return;
                }     
            }
            catch (Exception ex)
            {
                JaldaRel.Log.FTLog.Error(ex.Message);
            }
        }
    }
}
