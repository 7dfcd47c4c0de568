/*
 * An exception that inspects its own message to set PasswordProtected. It repeats the ulContext
 * parsing used by MAPIErrorsProvider.ParseErrorCode, then sets the flag to true only when the
 * parsed code is one of two listed values. Any missing or unparsable piece gives false.
 */
namespace JaldaRel.StoreProvider
{
    using JaldaRel.Log;
    using System;
    using System.Collections.Generic;

    internal class PSTPasswordProtectedException : Exception
    {
        public PSTPasswordProtectedException(string message) : base(message)
        {
            // base(message) runs first, so the message is already set when this check runs from
            // inside the constructor.
            IsPstPasswordProtected(message);
        }

        public bool PasswordProtected { get; private set; }

        private void IsPstPasswordProtected(string errMsg)
        {
            try
            {
                if (string.IsNullOrEmpty(errMsg))
                {
                    this.PasswordProtected = false;
                    return;
                }
                // As in ParseErrorCode, a "ulContext" at index 0 counts as absent.
                var index = errMsg.LastIndexOf("ulContext");
                string contextPart;
                if (index > 0)
                {
                    // substring the ulContext
                    contextPart = errMsg.Substring(index);
                }
                else
                {
                    this.PasswordProtected = false;
                    return;
                }
                string[] words;
                if (!string.IsNullOrEmpty(contextPart))
                {
                    // split the ulContext 805014132. We get [0] = ulContext, [1] = 805014132.
                    words = contextPart.Split(' ');
                }
                else
                {
                    this.PasswordProtected = false;
                    return;
                }
                int contextCode;
                if (words.Length > 1)
                {
                    // parse error code number
                    if (!int.TryParse(words[1], out contextCode))
                    {
                        this.PasswordProtected = false;
                        return;
                    }
                }
                else
                {

                    this.PasswordProtected = false;
                    return;
                }

                // The list is rebuilt on every call. The contextCode > 0 test rejects zero and
                // negative parses before the lookup.
                List<int> passwordProtectedCodes = new List<int>() { 805700609, 805700610 };
                if (contextCode > 0 && passwordProtectedCodes.Contains(contextCode))
                {
                    this.PasswordProtected = true;


                }
                else
                    this.PasswordProtected = false;
            }
            catch (Exception ex)
            {
                // The error is logged and swallowed, so construction never fails here. Because
                // every assignment comes just before a return, PasswordProtected keeps its default
                // of false if anything throws.
                FTLog.Error(ex.Message);
            }
        }
    }
}
