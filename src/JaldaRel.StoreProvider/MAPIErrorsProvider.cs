/*
 * Pulls pieces out of MAPI error message text. GetMAPIErrorMsg cuts out the span from "Error:" up
 * to "Component:". ParseErrorCode reads the number after the last "ulContext". StoreNotAccessible
 * checks that number against the two enum codes.
 */
namespace JaldaRel.StoreProvider
{
    using System;

    internal class MAPIErrorsProvider
    {
        /// <summary>
        /// For example, "x Error: bad Component: y" returns "Error: bad ". If there is no
        /// "Component:", the text runs to the end. If "Error:" is absent or sits at index 0, the
        /// result is empty because of the pos &gt; 0 test.
        /// </summary>
        public static string GetMAPIErrorMsg(string errMsg)
        {
            var mapiError = string.Empty;
            var pos = errMsg.IndexOf("Error:");
            if (pos > 0)
            {
                var end = errMsg.IndexOf("Component:", pos);
                mapiError = end >= 0 ? errMsg.Substring(pos, end - pos) : errMsg.Substring(pos);
            }
            return mapiError;
        }

        public static int ParseErrorCode(string errorMessage)
        {
            var mapiErrNumber = 0;
            if (string.IsNullOrEmpty(errorMessage))
            {
                return mapiErrNumber;
            }
            // An index of 0, meaning the message starts with "ulContext", is treated the same as
            // not found and returns 0.
            var index = errorMessage.LastIndexOf("ulContext");
            string contextPart;
            if (index > 0)
            {
                // substring the ulContext
                contextPart = errorMessage.Substring(index);
            }
            else
            {
                return mapiErrNumber;
            }
            string[] words;
            if (!string.IsNullOrEmpty(contextPart))
            {
                // split the ulContext 805014132. We get [0] = ulContext, [1] = 805014132.
                words = contextPart.Split(' ');
            }
            else
            {
                return mapiErrNumber;
            }

            // The split is on single spaces, so a double space makes words[1] empty. A failed
            // TryParse leaves the result at 0.
            if (words.Length > 1)
            {
                // parse error code number
                int.TryParse(words[1], out mapiErrNumber);
                return mapiErrNumber;
            }
            return mapiErrNumber;
        }

        public static bool StoreNotAccessible(string errMsg)
        {
            int ulContext = ParseErrorCode(errMsg);
            if (ulContext == (int)MAPIErrorsEnum.PATH_NOT_VALID || ulContext == (int)MAPIErrorsEnum.NO_ACCESS)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// The number in the message is parsed as decimal, so it matches these members only when
        /// the message carries their decimal values.
        /// </summary>
        public enum MAPIErrorsEnum
        {
            PATH_NOT_VALID = 0x10060101,
            NO_ACCESS = 0x10060204,
        }
    }
}
