/*
 * Maps an exception's COM HRESULT, read with Marshal.GetHRForException, onto a small enum of known
 * store error codes. It uses that code to decide whether a store is inaccessible and to log a
 * message chosen for that code. LogMapiError goes through GetMAPIError to pick a case, and each
 * logged message is trimmed by GetMAPIErrorMsg to the part that starts at "Error:". The class
 * keeps no state, and its static members can be called in any order.
 */
using System;
using System.Runtime.InteropServices;
using JaldaRel.Helpers.Texts;
using JaldaRel.Log;

namespace JaldaRel.Helpers
{
    public class MAPIErrorsProvider
    {
        /// <summary>
        /// Each member stores a raw HRESULT value, so a code can be cast straight to this enum.
        /// </summary>
        public enum MAPIErrorsEnum
        {
            PathNotValid = -2147221223,
            FileNotFound = -2147024843,
            IncorrectPath = -2147221233,
            NoWriteAccess = -2147024891,
            NoWritePermissions = -2146233088,
            NoReadAccess = -2147221219,
            TimeOut = -2147220479,
            CorruptStore = -2147219968,
            CorruptData = -2147221487,
            Unknown = -2147221486
        }

        /// <summary>
        /// Returns true for only the four codes checked below; every other HRESULT returns false.
        /// </summary>
        public static bool StoreNotAccessible(Exception ex)
        {
            var code = Marshal.GetHRForException(ex);

            if ((code == (int)MAPIErrorsEnum.NoWriteAccess)
                || (code == (int)MAPIErrorsEnum.NoReadAccess)
                || (code == (int)MAPIErrorsEnum.FileNotFound)
                || (code == (int)MAPIErrorsEnum.PathNotValid))
            {
                return true;
            }

            return false;
        }

        public static MAPIErrorsEnum GetMAPIError(Exception e)
        {
            MAPIErrorsEnum result = MAPIErrorsEnum.Unknown;

            // Enum.Parse receives the HRESULT as a decimal string; if parsing throws, the
            // exception is swallowed and result stays Unknown.
            try
            {
                result = (MAPIErrorsEnum)Enum.Parse(typeof(MAPIErrorsEnum), Marshal.GetHRForException(e).ToString());
            }
            catch { }

            return result;
        }

        /// <summary>
        /// logAsError only picks the log level (Error or Debug); the message text is the same
        /// either way.
        /// </summary>
        public static void LogMapiError(Exception e, string storagePath, bool logAsError)
        {
            MAPIErrorsEnum result = GetMAPIError(e);

            // Any code without its own case below, Unknown included, falls to default and logs a
            // generic message without the store path.
            switch (result)
            {
                // This message gets only the trimmed error text, not storagePath.
                case MAPIErrorsEnum.IncorrectPath:
                    if (logAsError)
                        FTLog.Error(string.Format(Errors.StorePathIsIncorrect, GetMAPIErrorMsg(e.Message)), e);
                    else
                        FTLog.Debug(string.Format(Errors.StorePathIsIncorrect, GetMAPIErrorMsg(e.Message)), e);
                    break;
                case MAPIErrorsEnum.PathNotValid:
                    if (logAsError)
                        FTLog.Error(string.Format(Errors.StorePathInvalid, GetMAPIErrorMsg(e.Message), storagePath), e);
                    else
                        FTLog.Debug(string.Format(Errors.StorePathInvalid, GetMAPIErrorMsg(e.Message), storagePath), e);
                    break;
                case MAPIErrorsEnum.FileNotFound:
                    if (logAsError)
                        FTLog.Error(string.Format(Errors.StoreFileNotFound, GetMAPIErrorMsg(e.Message), storagePath), e);
                    else
                        FTLog.Debug(string.Format(Errors.StoreFileNotFound, GetMAPIErrorMsg(e.Message), storagePath), e);
                    break;
                case MAPIErrorsEnum.NoReadAccess:
                    if (logAsError)
                        FTLog.Error(string.Format(Errors.StorePathNoRead, GetMAPIErrorMsg(e.Message), storagePath), e);
                    else
                        FTLog.Debug(string.Format(Errors.StorePathNoRead, GetMAPIErrorMsg(e.Message), storagePath), e);
                    break;
                case MAPIErrorsEnum.NoWriteAccess:
                    if (logAsError)
                        FTLog.Error(string.Format(Errors.StorePathNoWrite, GetMAPIErrorMsg(e.Message), storagePath), e);
                    else
                        FTLog.Debug(string.Format(Errors.StorePathNoWrite, GetMAPIErrorMsg(e.Message), storagePath), e);
                    break;
                // Logs the same message text as NoWriteAccess.
                case MAPIErrorsEnum.NoWritePermissions:
                    if (logAsError)
                        FTLog.Error(string.Format(Errors.StorePathNoWrite, GetMAPIErrorMsg(e.Message), storagePath), e);
                    else
                        FTLog.Debug(string.Format(Errors.StorePathNoWrite, GetMAPIErrorMsg(e.Message), storagePath), e);
                    break;
                default:
                    if (logAsError)
                        FTLog.Error("MAPI Error:", e);
                    else
                        FTLog.Debug("MAPI Error:", e);
                    break;
            }
        }

        public static string GetMAPIErrorMsg(Exception ex)
        {
            return GetMAPIErrorMsg(ex.Message);
        }



        /// <summary>
        /// Keeps the text from "Error:" up to, but not including, "Component:"; for "X Error: bad
        /// Component: Y" it returns "Error: bad ". If "Component:" does not come after "Error:",
        /// the rest of the string is kept. A null errMsg throws.
        /// </summary>
        public static string GetMAPIErrorMsg(string errMsg)
        {
            string ret = string.Empty;
            var startMsgIndex = errMsg.IndexOf("Error:", StringComparison.Ordinal);
            // The test is > 0, so a message with "Error:" at index 0 comes back whole, as one
            // without it does.
            if (startMsgIndex > 0)
            {
                var endMsgIndex = errMsg.IndexOf("Component:", StringComparison.Ordinal);
                if (endMsgIndex > startMsgIndex)
                    ret = errMsg.Substring(startMsgIndex, endMsgIndex - startMsgIndex);
                else
                    ret = errMsg.Substring(startMsgIndex);
            }
            else
            {
                ret = errMsg;
            }

            return ret;
        }
    }
}
