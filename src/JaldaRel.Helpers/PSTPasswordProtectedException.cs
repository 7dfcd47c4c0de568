/*
 * An exception that works out from its own message whether the failure came from a
 * password-protected PST. The constructor passes the message to IsPstPasswordProtected, which
 * looks for a numeric context code after the last 'ulContext'. It sets PasswordProtected when that
 * code is one of two listed values.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using JaldaRel.Log;

namespace JaldaRel.Helpers
{
    class PSTPasswordProtectedException : Exception
    {
        public bool PasswordProtected { get; private set; }   

        public PSTPasswordProtectedException(string message)
            : base(message)
        {
            IsPstPasswordProtected(message);
        }

        void IsPstPasswordProtected(string errMsg)
        {
            try
            {
                if (String.IsNullOrEmpty(errMsg))
                {
                    PasswordProtected = false;
                    return;
                }

                int ulPos;
                // The text from the last 'ulContext' onward is split on single spaces, and the
                // second word must be an integer. Example: '... ulContext 805700609 ...' gives the
                // words 'ulContext' and '805700609', a listed code, so PasswordProtected is true.
                // 'ulContext: 5' gives 5, which is not listed, so false. Two spaces leave an empty
                // second word and also give false.
                ulPos = errMsg.LastIndexOf("ulContext");
                string contextPart;
                if (ulPos > 0)
                {
                    contextPart = errMsg.Substring(ulPos);
                }
                else
                {
                    PasswordProtected = false;
                    return;
                }

                string[] words;
                if (!String.IsNullOrEmpty(contextPart))
                {
                    words = contextPart.Split(new char[] { ' ' });
                }
                else
                {
                    PasswordProtected = false;
                    return;
                }

                int contextCode;
                if (words.Length > 1)
                {
                    if (!int.TryParse(words[1], out contextCode))
                    {
                        PasswordProtected = false;
                        return;
                    }
                }
                else
                {
                    PasswordProtected = false;
                    return;
                }

                List<int> passwordProtectedCodes = new List<int>() { 805700609, 805700610 };
                if (contextCode > 0 && passwordProtectedCodes.Contains(contextCode))
                {
                    PasswordProtected = true;
                }
                else
                {
                    PasswordProtected = false;
                }
            }
            catch (Exception ex)
            {
                // A thrown exception is only logged, and PasswordProtected then keeps its default
                // of false.
                FTLog.Error(ex.Message);
            }
        }
    }
}
