//=========================================================
// Package   : KWT
// File      : WinRegistry.cs
// Class     : internal static class WinRegistry
// Created   : 11.01.2012
//
// Reading and writing KWT related settings
// in the Microsoft Windows registry
//=========================================================

using System;
using System.Globalization;
using Microsoft.Win32;

namespace Kwt
{
/// <summary>
/// Static helper for the translator's registry access; all per-user settings live under one fixed
/// key below HKEY_CURRENT_USER.
/// </summary>
internal static class WinRegistry
{
    static KwtTrace trace = KwtTrace.GetInstance("WinRegistry");

    // key under "HKEY_CURRENT_USER\Software"
    const string kwtKey                = @"Software\SAP\Knowledge Warehouse\Knowledge Warehouse Translator";

    // keys under "HKEY_CLASSES_ROOT\CLSID\{ ... }"
    const string clsidKey              = "CLSID";
    const string inprocServer32Key     = "InprocServer32";
    const string assemblyKey           = "Assembly";

    // Writing KWT settings in registry under 'HKEY_CURRENT_USER\Software'
    public static bool Put(string pKeyName, string pValue)
    {
        try
        {
            // CreateSubKey opens the key or creates it when absent, so the first write on a fresh
            // profile also succeeds. Names are stored upper-cased with the invariant culture so
            // that Get finds them regardless of the caller's casing or locale.
            Registry.CurrentUser.CreateSubKey(kwtKey).SetValue(pKeyName.ToUpper(CultureInfo.InvariantCulture), pValue);
            return true;
        }
        catch (Exception exc)
        {
            // A failed write is traced and shown to the user, and the caller only gets false;
            // nothing is retried.
            trace.TraceThrowable("Put", exc);
            DialogFactory.OpenErrorDialog(exc.Message + Environment.NewLine +
                "Writing registry " + pKeyName.ToUpper(CultureInfo.InvariantCulture));
            return false;
        }
    }

    // Reading KWT settings from registry under 'HKEY_CURRENT_USER\Software'
    public static string Get(string pKeyName, string pDefValue)
    {
        // A missing settings key is not an error: every lookup then falls back to the default
        // without a dialog.
        RegistryKey kwtRegKey = Registry.CurrentUser.OpenSubKey(kwtKey);
        if (kwtRegKey == null)
        {
            return pDefValue;
        }
        try
        {
            // The cast throws when the stored value is not a string (for example a DWORD), which
            // ends in the catch below and yields the default.
            string Value = (string)kwtRegKey.GetValue(pKeyName.ToUpper(CultureInfo.InvariantCulture));
            // An empty stored string counts as unset, so a setting can never be read back as empty
            // unless the default is empty too.
            if (String.IsNullOrEmpty(Value))
            {
                Value = pDefValue;
            }
            return Value;
        }
        catch (Exception exc)
        {
            trace.TraceThrowable("Get", exc);
            DialogFactory.OpenErrorDialog(exc.Message + Environment.NewLine +
                "Reading registry " + pKeyName.ToUpper(CultureInfo.InvariantCulture));
            return pDefValue;
        }
    }

    // Reading file path of a registered COM service
    public static string Get(string pSubKey)
    {
        try
        {
            // Navigating the following registry tree structure:
            // HKEY_CLASSES_ROOT\
            //     <ProgID>        <= pSubKey
            //         CLSID
            //           (Default) = {...}
            //     CLSID
            //         {...}       <= Value of (Default) of former key
            //             InprocServer32
            //                 Assembly = <Value to retrieve>
            RegistryKey classesRoot = Registry.ClassesRoot;

            // An unregistered ProgID gives null without tracing; the later lookups are not checked
            // and a missing CLSID subkey or entry throws, which the catch turns into null as well.
            RegistryKey compoundIdKey = classesRoot.OpenSubKey(pSubKey);
            if(compoundIdKey == null) 
            {
                return null;
            }

            RegistryKey storedCompIdKey = compoundIdKey.OpenSubKey(clsidKey);
            Object defaultValue = storedCompIdKey.GetValue(null);
            string myCompId = (string)defaultValue;

            compoundIdKey = classesRoot.OpenSubKey(clsidKey);
            compoundIdKey = compoundIdKey.OpenSubKey(myCompId);

            storedCompIdKey = compoundIdKey.OpenSubKey(inprocServer32Key);
            // Prefers the Assembly value under InprocServer32; without that subkey the class key's
            // own default value is returned instead.
            if (storedCompIdKey != null)
            {
                defaultValue = storedCompIdKey.GetValue(assemblyKey);
            }
            else
            {
                defaultValue = compoundIdKey.GetValue(null);
            }

            return (string)defaultValue;
        }
        catch (Exception exc)
        {
            trace.TraceThrowable("Get", exc);
            return null;
        }
    }
}
}
