/*
 * Thin wrappers over Microsoft.Win32.Registry for reading, writing and deleting named values, plus
 * a check of the default mail client. In the value methods, a Key of 1 selects HKEY_CURRENT_USER
 * and any other number HKEY_LOCAL_MACHINE. sKey is a subkey path that is opened without being
 * created. Exceptions become a false result instead of propagating, and are logged except on
 * delete.
 */
using System;
using Microsoft.Win32;

using JaldaRel.Log;
using JaldaRel.Texts;

namespace JaldaRel.Helpers
{
    public static class RegistryHelper
    {
        //----------------------------------------------------------------------
        //returns the value of the passed in key name
        //----------------------------------------------------------------------
        public static bool ReadRegistryValue(short Key, string sKey, string sKeyName, ref object oNameValue)
        {
            // Returns true only when the key opens and the value exists. If the key opens but the
            // value is missing, oNameValue is overwritten with null and false is returned, so the
            // caller's default does not survive. The result has whatever type GetValue returns,
            // for example string for REG_SZ or int for REG_DWORD.
            try
            {
                RegistryKey rk;

                if (Key == 1)
                {
                    rk = Registry.CurrentUser.OpenSubKey(sKey);
                    if (rk != null)
                        oNameValue = rk.GetValue(sKeyName);
                    else
                        return false;             
                }
                else
                {
                    rk = Registry.LocalMachine.OpenSubKey(sKey);
                    if (rk != null)
                        oNameValue = rk.GetValue(sKeyName);
                    else
						return false;
				}

                rk.Close();

                if (oNameValue != null)
                    return true;
            }
            catch (Exception ex)
            {
                FTLog.Error(ex.Message);
                return false;
            }

			return false;
        }

        //----------------------------------------------------------------------
        //writes a value to a registry key name
        //----------------------------------------------------------------------
        public static bool WriteRegistryValue(short Key, string sKey, string sKeyName, ref object KeyValue)
        {
            // Opening with write access does not create a missing key, so writing to a key that
            // does not exist returns false. SetValue infers the value kind from KeyValue's runtime
            // type. Permission errors are logged and give false.
            try
            {
                RegistryKey rk;

                if (Key == 1)
                {
                    rk = Registry.CurrentUser.OpenSubKey(sKey, true);
                    if (rk != null)
                    {
                        rk.SetValue(sKeyName, KeyValue);
                    }
                }
                else
                {
                    rk = Registry.LocalMachine.OpenSubKey(sKey, true);
                    if (rk != null)
                    {
                        rk.SetValue(sKeyName, KeyValue);
                    }
                }

                if (rk != null)
                {
                    rk.Close();
                }
                
                // A key that could not be opened means nothing was written.
                return rk != null;
            }
            catch (Exception ex)
            {
                FTLog.Error(ex.Message);
                return false;
            }
        }

        //----------------------------------------------------------------------
        //deletes a registry key name
        //----------------------------------------------------------------------
        public static bool DeleteRegistryKey(short Key, string sKey, string sKeyname)
        {
            // Removes a named value, not a key, and only if it is present. A missing key or value
            // still returns true; only an exception gives false, and it is not logged.
            try
            {
                RegistryKey rk;
                if (Key == 1)
                {
                    rk = Registry.CurrentUser.OpenSubKey(sKey, true);
                    if (rk != null)
                    {
                        if (Array.IndexOf(rk.GetValueNames(), sKeyname) >= 0)
                        {
                            rk.DeleteValue(sKeyname);
                        }
                    }
                }
                else
                {
                    rk = Registry.LocalMachine.OpenSubKey(sKey, true);
                    if (rk != null)
                    {
                        if (Array.IndexOf(rk.GetValueNames(), sKeyname) >= 0)
                        {
                            rk.DeleteValue(sKeyname);
                        }
                    }
                }

                if (rk != null)
                {
                    rk.Close();
                }

                return true;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        public static bool OutlookFound()
        {
            // Reads the default value of Software\Clients\Mail from the user hive, and falls back
            // to the machine hive only when the user's value is missing or names another client.
            // The comparison with 'Microsoft Outlook' is case-insensitive.
            bool retVal = false;
            string value = string.Empty;
            try
            {
                RegistryKey ctlKeyDefaultMailClient = Registry.CurrentUser.OpenSubKey(@"Software\Clients\Mail", false);

                if (ctlKeyDefaultMailClient != null)
                {
                    // An empty name reads the key's default value, and the second argument turns
                    // an unset default into an empty string instead of null.
                    value = ctlKeyDefaultMailClient.GetValue("", "").ToString();
                }

                if (!String.IsNullOrEmpty(value) && value.ToLower().Equals(@"Microsoft Outlook".ToLower()))
                {
                    retVal = true;
                    ctlKeyDefaultMailClient.Close();
                }
                else
                {
                    ctlKeyDefaultMailClient?.Close();
                    // The user key is closed before the variable is reused for the machine key;
                    // the null-conditional call covers a user key that did not exist.
                    ctlKeyDefaultMailClient = Registry.LocalMachine.OpenSubKey(@"Software\Clients\Mail", false);
                    if (ctlKeyDefaultMailClient != null)
                    {
                        value = ctlKeyDefaultMailClient.GetValue("", "").ToString();
                        if (!String.IsNullOrEmpty(value) && value.ToLower().Equals(@"Microsoft Outlook".ToLower()))
                        {
                            retVal = true;
                        }

                        ctlKeyDefaultMailClient.Close();
                    }
                }
            }
            catch (System.Security.SecurityException ex)
            {
                // The user does not have the permissions required to read from the registry key.
                FTLog.Error(string.Format(LogTexts.Errors_RegistryOpenSecurityError, ex.Message));
                retVal = false;
            }
            catch (Exception ex)
            {
                FTLog.Error(LogTexts.Errors_RegistryOpenError);
                retVal = false;
            }

            return retVal;
        }
    }
}
