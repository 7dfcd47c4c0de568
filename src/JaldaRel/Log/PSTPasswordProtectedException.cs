/*
 * Wraps an exception and records whether its message carries a context code from a fixed set.
 * FTLog.ReportProblem uses this to turn a password-protected default PST into its own error
 * message. Any other failure is rethrown through RealException, which holds the original
 * exception.
 */
using JaldaRel.Log;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;

namespace JaldaRel.Log
{
    public class PSTPasswordProtectedException : Exception
    {

        /// <summary>
        /// ex must not be null, because its Message is read in the base constructor call before
        /// anything else runs.
        /// </summary>
        public PSTPasswordProtectedException(Exception ex) : base(ex.Message)
        {
            IsPstPasswordProtected(ex.Message);
            RealException = ex;
        }

        /// <summary>
        /// Indicates if the PST (probably default can exists more that one) has password protection
        /// </summary>
        public bool PasswordProtected { get; private set; }

        public Exception RealException { get; private set; }

        /// <summary>
        /// Checks if the error was given because the default outlook pst file has a password.
        /// </summary>
        private void IsPstPasswordProtected(string errMsg)
        {
            try
            {
                if (string.IsNullOrEmpty(errMsg))
                {
                    PasswordProtected = false;
                    return;
                }
                else
                {
                    // Keeps the text from the last "ulContext" onward. A match at index 0 is
                    // treated like no match, so a message starting with it gives false.
                    int lastIndex = errMsg.LastIndexOf("ulContext"); if (lastIndex > 0) { errMsg = errMsg.Substring(lastIndex); } else { PasswordProtected = false; return; }
                    string[] parameters;
                    if (!string.IsNullOrEmpty(errMsg))
                    {
                        // After splitting on spaces, the token that follows must parse as an
                        // integer. For example, "ulContext 42 x" gives 42. A message ending at
                        // "ulContext" has one part and gives false.
                        parameters = errMsg.Split(new char[] { ' ' });
                    }
                    else
                    {
                        PasswordProtected = false;
                        return;
                    }

                    int contextCode;
                    if (parameters.Length > 1)
                    {
                        if (!int.TryParse(parameters[1], out contextCode)) { PasswordProtected = false; return; }
                    }
                    else
                    {
                        PasswordProtected = false;
                        return;
                    }

                    // Only these two codes mean password protection. Any other code, including
                    // zero or a negative one, gives false.
                    List<int> passwordProtectedCodes = new List<int>() { 805700609, 805700610 };

                    if (contextCode > 0)
                    {
                        if (passwordProtectedCodes.Contains(contextCode))
                        {
                            PasswordProtected = true;
                            return;
                        }
                    }

                    PasswordProtected = false;
                }
            }
            catch (Exception exc)
            {
                // When parsing throws, the error is logged and PasswordProtected keeps its default
                // of false.
                FTLog.Error(exc);
            }
        }

    }
}
