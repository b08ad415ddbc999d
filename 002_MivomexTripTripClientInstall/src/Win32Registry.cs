using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace Mivomex.Trip.TripClient.Install
{
/// <summary>
/// The values are ordinals, not bit flags, so compare them with equality and do not combine them.
/// </summary>
[Flags]
public enum REG_VALUE_TYPE : uint
{
  REG_NONE                       = 0, // No type
  REG_SZ                         = 1,  // Unicode nul terminated string
  REG_EXPAND_SZ                  = 2,  // Unicode nul terminated string (With environment variable references)
  REG_BINARY                     = 3,  // Free form binary
  REG_DWORD                      = 4,  // 32-bit number
  REG_DWORD_LITTLE_ENDIAN        = 4,  // 32-bit number (same as REG_DWORD)
  REG_DWORD_BIG_ENDIAN           = 5,  // 32-bit number (big-endian)
  REG_LINK                       = 6,  // Symbolic Link (unicode)
  REG_MULTI_SZ                   = 7,  // Multiple Unicode strings
  REG_RESOURCE_LIST              = 8,  // Resource list in the resource map
  REG_FULL_RESOURCE_DESCRIPTOR   = 9,  // Resource list in the hardware description
  REG_RESOURCE_REQUIREMENTS_LIST = 10,
  REG_QWORD                      = 11, // 64-bit number
  REG_QWORD_LITTLE_ENDIAN        = 11  // 64-bit number (same as REG_QWORD)
}


internal enum Win32RegSAM : int
{
  QueryValue        = 0x0001,
  SetValue          = 0x0002,
  CreateSubKey      = 0x0004,
  EnumerateSubKeys  = 0x0008,
  Notify            = 0x0010,
  CreateLink        = 0x0020,
  /// <summary>
  /// Chooses the 32-bit or 64-bit registry view on a 64-bit system; these bits are ORed into every
  /// access mask.
  /// </summary>
  WOW64_32Key       = 0x0200,
  WOW64_64Key       = 0x0100,
  WOW64_Res         = 0x0300,

  Delete            = 0x00010000,
  StandardRightsRead = 0x00020000,

  // 0x00020000 | KEY_QUERY_VALUE |KEY_ENUMERATE_SUB_KEYS |KEY_NOTIFY
  Read              = 0x00020019,

  // 0x00020000 | KEY_SET_VALUE | KEY_CREATE_SUB_KEY
  Write             = 0x00020006,

  // Execute = READ,
  Execute           = 0x00020019,

  // 0x000F0000 | KEY_QUERY_VALUE | KEY_SET_VALUE | KEY_CREATE_SUB_KEY | KEY_ENUMERATE_SUB_KEYS | KEY_NOTIFY | KEY_CREATE_LINK
  AllAccess         = 0x000F003F
}

/// <summary>
/// Wraps the predefined hive handles, which are fixed constants and are never closed.
/// </summary>
internal class Win32RegHive
{
  internal Win32RegHive(uint hiveid)
  {
    m_id = new UIntPtr(hiveid);
  }

  internal UIntPtr Id
  {
    get
    {
      return m_id;
    }
  }

  private UIntPtr m_id;

  public static Win32RegHive ClassesRoot  = new Win32RegHive(0x80000000);
  public static Win32RegHive LocalMachine = new Win32RegHive(0x80000002);
  public static Win32RegHive CurrentUser  = new Win32RegHive(0x80000001);
}

internal class Win32Registry
{
  /// <summary>
  /// A handle returned in a uint is truncated on a 64-bit process; these signatures assume a 32-bit
  /// process.
  /// </summary>
  [DllImport("Advapi32.dll", SetLastError=true)]
  private static extern int RegOpenKeyEx(UIntPtr hKey, string lpSubKey, uint ulOptions, Int32 samDesired, out uint phkResult);
  [DllImport("Advapi32.dll")]
  private static extern uint RegCloseKey(uint hKey);
  [DllImport("advapi32.dll", SetLastError=true)]
  public static extern int RegQueryValueEx(uint hKey,
                                           string lpValueName,
                                           int lpReserved,
                                           ref REG_VALUE_TYPE lpType,
                                           System.Text.StringBuilder lpData,
                                           ref uint lpcbData);
  [DllImport("advapi32.dll", EntryPoint="RegQueryValueEx", SetLastError=true)]
  public static extern int RegGetValueType(uint hKey,
                                           string lpValueName,
                                           int lpReserved,
                                           ref REG_VALUE_TYPE lpType,
                                           IntPtr lpData,
                                           IntPtr lpcbData);
  [DllImport("advapi32.dll", EntryPoint="RegQueryValueEx", SetLastError=true)]
  public static extern int RegQueryIntValue(uint hKey,
                                            string lpValueName,
                                            int lpReserved,
                                            ref REG_VALUE_TYPE lpType,
                                            ref uint lpData,
                                            ref uint lpcbData);

  [DllImport("advapi32.dll", SetLastError=true)]
  public static extern int RegCreateKeyEx(UIntPtr hKey,
                                          [MarshalAs(UnmanagedType.LPTStr)] string lpSubKey,
                                          Int32 lpReserved,
                                          [MarshalAs(UnmanagedType.LPTStr)] string lpClassOPT,
                                          uint ulOptions,
                                          Int32 samDesired,
                                          UIntPtr lpSecurityAttributes, 
                                          out uint  phkResult,
                                          out uint  plDisposition);

  [DllImport("advapi32.dll", SetLastError=true)]
  public static extern int RegSetValueEx(uint hKey,
                                         string lpValueName,
                                         uint ulReserved,
                                         REG_VALUE_TYPE ulType,
                                         string lpData,
                                         uint cbData);

  [DllImport("advapi32.dll", SetLastError=true)]
  public static extern int RegSetValueEx(uint hKey,
                                         string lpValueName,
                                         uint ulReserved,
                                         REG_VALUE_TYPE ulType,
                                         IntPtr lpData,
                                         Int32 cbData);

  [DllImport("advapi32.dll", SetLastError=true)]
  public static extern int RegDeleteKeyEx(uint hKey,
                                          string lpSubKey,
                                          Int32 samDesired,
                                          uint Reserved);

  [DllImport("advapi32.dll", SetLastError=true)]
  public static extern int RegDeleteValue(uint hKey,
                                          string lpSubKey);

  [DllImport("advapi32.dll")]
  private static extern int RegEnumKeyEx(uint hkey, uint index, System.Text.StringBuilder lpName, ref uint lpcbName, IntPtr reserved, IntPtr lpClass, IntPtr lpcbClass, out long lpftLastWriteTime);
  


  // ================================================================================================================
  // =====   Interface   ============================================================================================
  // ================================================================================================================
  #region ===   Interface   ===

  /// <summary>
  /// GetRegKey64 returns specified property of specified key
  /// 
  /// In 64bit OS returns property from 64bit section of registry
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="inKeyName">Key name to be searched</param>
  /// <param name="inPropertyName">Name of the property to be retrieved</param>
  /// <returns>Property value; if key or property is not found returns null</returns>
  public static string GetRegKey64(Win32RegHive inHive, string inKeyName, string inPropertyName)
  {
    // The key is opened in the 64-bit view, so WOW64 redirection does not send the read to
    // WOW6432Node.
    return GetRegKey(inHive, inKeyName, Win32RegSAM.WOW64_64Key, inPropertyName);
  }

  /// <summary>
  /// GetRegKey32 returns specified property of specified key
  /// 
  /// In 64bit OS returns property from 32bit section of registry
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="inKeyName">Key name to be searched</param>
  /// <param name="inPropertyName">Name of the property to be retrieved</param>
  /// <returns>Property value; if key or property is not found returns null</returns>
  public static string GetRegKey32(Win32RegHive inHive, string inKeyName, string inPropertyName)
  {
    return GetRegKey(inHive, inKeyName, Win32RegSAM.WOW64_32Key, inPropertyName);
  }


  /// <summary>
  /// GetRegKey returns specified property of specified key
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="inKeyName">Key name to be searched</param>
  /// <param name="in32or64key">Determines if 32 or 64bit key value is searched for</param>
  /// <param name="inPropertyName">Name of the property to be retrieved</param>
  /// <returns>Property value; if key or property is not found returns null</returns>
  private static string GetRegKey(Win32RegHive inHive, string inKeyName, Win32RegSAM in32or64key, string inPropertyName)
  {
    uint hkey = 0;
  
    try
    {
      int result;
      // Read rights only, so a lookup does not require write access to the key.
      Int32 samopen = (Int32)Win32RegSAM.StandardRightsRead | (Int32)Win32RegSAM.QueryValue | (Int32)Win32RegSAM.EnumerateSubKeys | (int)in32or64key;
      result = RegOpenKeyEx(inHive.Id, inKeyName, 0, samopen, out hkey);
      if (result != 0)
      {
        return null;
      }

      REG_VALUE_TYPE proptype = REG_VALUE_TYPE.REG_NONE;
      uint sizelookup = 0;
      // Called with no buffer only to learn the type; a missing value leaves REG_NONE and the
      // method returns null.
      RegGetValueType(hkey, inPropertyName, 0, ref proptype, IntPtr.Zero, IntPtr.Zero);
      if ( (proptype == REG_VALUE_TYPE.REG_SZ) || (proptype == REG_VALUE_TYPE.REG_EXPAND_SZ) )
      {
        // A value longer than the 1024-byte buffer gives ERROR_MORE_DATA (234) and the size it
        // needs, and is read again into a buffer of that size.
        System.Text.StringBuilder sb = new System.Text.StringBuilder(1024);
        sizelookup = 1024;
        result = RegQueryValueEx(hkey, inPropertyName, 0, ref proptype, sb, ref sizelookup);
        if (result == 234)
        {
          sb = new System.Text.StringBuilder((int)sizelookup);
          result = RegQueryValueEx(hkey, inPropertyName, 0, ref proptype, sb, ref sizelookup);
        }
        return result == 0 ? sb.ToString() : null;
      }
      else if (proptype == REG_VALUE_TYPE.REG_DWORD)
      {
        uint val = 0;
        // DWORD values are returned as decimal text, e.g. 0x10 becomes "16".
        sizelookup = sizeof(UInt32);
        RegQueryIntValue(hkey, inPropertyName, 0, ref proptype, ref val, ref sizelookup);
        return val.ToString();
      }

      // For all other types
      return null;
    }

    finally
    {
      // hkey is 0 when the open failed, so only real handles are closed.
      if (hkey != 0)
      {
        RegCloseKey(hkey);
      }
    }
  }



  /// <summary>
  /// GetRegSubKeys32 returns sub-key(s) of specified key
  /// 
  /// In 64bit OS returns sub-keys from 32bit section of registry
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="inKeyName">Key name to be searched</param>
  /// <returns>Sub-key names; if key is not found or has no sub-keys returns null</returns>
  public static string[] GetRegSubKeys32(Win32RegHive inHive, string inKeyName)
  {
    return GetRegSubKeys(inHive, inKeyName, Win32RegSAM.WOW64_32Key);
  }

  /// <summary>
  /// GetRegSubKeys64 returns sub-key(s) of specified key
  /// 
  /// In 64bit OS returns sub-keys from 64bit section of registry
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="inKeyName">Key name to be searched</param>
  /// <returns>Sub-key names; if key is not found or has no sub-keys returns null</returns>
  public static string[] GetRegSubKeys64(Win32RegHive inHive, string inKeyName)
  {
    return GetRegSubKeys(inHive, inKeyName, Win32RegSAM.WOW64_64Key);
  }


  /// <summary>
  /// GetRegSubKeys returns sub-key(s) of specified key
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="inKeyName">Key name to be searched</param>
  /// <param name="in32or64key">Determines if 32 or 64bit key value is searched for</param>
  /// <returns>Sub-key names; if key is not found or has no sub-keys returns null</returns>
private static string[] GetRegSubKeys(Win32RegHive inHive, string inKeyName, Win32RegSAM in32or64key)
{
  uint hkey = 0;
  List<string> subkeys = null;

  try
  {
    int result;
    // A missing key returns null, just like a key with no sub-keys, so callers cannot tell the two
    // apart.
    Int32 samopen = (Int32)Win32RegSAM.StandardRightsRead | (Int32)Win32RegSAM.QueryValue | (Int32)Win32RegSAM.EnumerateSubKeys | (Int32)Win32RegSAM.Notify | (int)in32or64key;
    result = RegOpenKeyEx(inHive.Id, inKeyName, 0, samopen, out hkey);
    if (result != 0)
    {
      return null;
    }
    


    // Enumerate sub-keys
    uint index = 0;
    uint subkeysize = 1024;
    long ftlastwritetime = 0;

    // Allocate the key name buffer
    // Win32 RegEnumKeyEx() requires buffer size in chars, including nul termination char...
    System.Text.StringBuilder sb = new System.Text.StringBuilder((int)subkeysize);   

    // Enumeration ends at the first non-zero result, usually when there are no more items; any
    // other error also ends it quietly.
    while (RegEnumKeyEx(hkey, index, sb, ref subkeysize, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, out ftlastwritetime) == 0)
    {
      // Deferred creation of the list
      if (subkeys == null)
      {
        // The list is created only when a first sub-key is found, so an empty key gives null and
        // not an empty array.
        subkeys = new List<string>();
      }

      subkeys.Add(sb.ToString());
      index ++;


      // Reset for next round
      subkeysize = 0x400;
    }

  }

  finally
  {
    if (hkey != 0)
    {
      RegCloseKey(hkey);
    }
  }


  // Return sub-keys
  if (subkeys != null)
  {
    return subkeys.ToArray();
  }
  else
  {
    return null;
  }
}



  /// <summary>
  /// SetRegKey32 sets specified property on specified key
  /// 
  /// In 64bit OS sets property in 32bit section of registry
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="inKeyName">Key name to be searched</param>
  /// <param name="inCreateKey">Set to true if key is to be created</param>
  /// <param name="inPropertyName">Name of the property to be set</param>
  /// <param name="inPropertyValue">The new property value</param>
  public static void SetRegKey32(Win32RegHive inHive, string inKeyName, bool inCreateKey, string inPropertyName, string inPropertyValue)
  {
    // The string value is stored as REG_SZ.
    SetRegKey(inHive, inKeyName, inCreateKey, Win32RegSAM.WOW64_32Key, inPropertyName, inPropertyValue);
  }

  /// <summary>
  /// SetRegKey64 sets specified property on specified key
  /// 
  /// In 64bit OS sets property in 64bit section of registry
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="inKeyName">Key name to be searched</param>
  /// <param name="inCreateKey">Set to true if key is to be created</param>
  /// <param name="inPropertyName">Name of the property to be set</param>
  /// <param name="inPropertyValue">The new property value</param>
  public static void SetRegKey64(Win32RegHive inHive, string inKeyName, bool inCreateKey, string inPropertyName, string inPropertyValue)
  {
    SetRegKey(inHive, inKeyName, inCreateKey, Win32RegSAM.WOW64_64Key, inPropertyName, inPropertyValue);
  }

  /// <summary>
  /// SetRegKey32 sets specified property on specified key
  /// 
  /// In 64bit OS sets property in 32bit section of registry
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="inKeyName">Key name to be searched</param>
  /// <param name="inCreateKey">Set to true if key is to be created</param>
  /// <param name="inPropertyName">Name of the property to be set</param>
  /// <param name="inPropertyValue">The new property value</param>
  public static void SetRegKey32(Win32RegHive inHive, string inKeyName, bool inCreateKey, string inPropertyName, UInt32 inPropertyValue)
  {
    SetRegKey(inHive, inKeyName, inCreateKey, Win32RegSAM.WOW64_32Key, inPropertyName, inPropertyValue);
  }

  /// <summary>
  /// SetRegKey64 sets specified property on specified key
  /// 
  /// In 64bit OS sets property from 64bit section of registry
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="inKeyName">Key name to be searched</param>
  /// <param name="inCreateKey">Set to true if key is to be created</param>
  /// <param name="inPropertyName">Name of the property to be set</param>
  /// <param name="inPropertyValue">The new property value</param>
  public static void SetRegKey64(Win32RegHive inHive, string inKeyName, bool inCreateKey, string inPropertyName, UInt32 inPropertyValue)
  {
    SetRegKey(inHive, inKeyName, inCreateKey, Win32RegSAM.WOW64_64Key, inPropertyName, inPropertyValue);
  }


  /// <summary>
  /// SetRegKey sets specified property to specified key
  /// </summary>
  /// <param name="inHive">Hive to be where we search from</param>
  /// <param name="inKeyName">Key name to be searched</param>
  /// <param name="inCreateKey">Set to true if key is to be created</param>
  /// <param name="in32or64key">Determines if 32 or 64bit key value is searched for</param>
  /// <param name="inPropertyName">Name of the property to be set</param>
  /// <param name="inPropertyValue">The new property value</param>
  private static void SetRegKey(Win32RegHive inHive, string inKeyName, bool inCreateKey, Win32RegSAM in32or64key, string inPropertyName, string inPropertyValue)
  {
    uint hkey = 0;
  
    try
    {
      int result;
      uint disposition = 0;
      // SetValue is always requested; CreateSubKey is added only when the key may be created.
      Int32 samopen = (Int32)Win32RegSAM.StandardRightsRead | (Int32)Win32RegSAM.SetValue | (int)in32or64key;
      if (inCreateKey)
      {
        samopen |= (Int32)Win32RegSAM.CreateSubKey;
        // An empty class string and options 0 create a normal, non-volatile key.
        result = RegCreateKeyEx(inHive.Id, inKeyName, 0, String.Empty, 0, samopen, UIntPtr.Zero, out hkey, out disposition);
      }
      else
      {
        result = RegOpenKeyEx(inHive.Id, inKeyName, 0, samopen, out hkey);
      }
      if (result != 0)
      {
        // The registry function returns the error code directly, so it is given to GetLastMessage
        // without reading the last error.
        throw new System.Configuration.Install.InstallException(String.Format("Unable to open/create registry key {0} for writing. {1}", inKeyName, Win32Error.GetLastMessage(result)));
      }
        
      if (result == 0)
      {
        // cbData is the byte count of the ANSI string the value is marshalled to, with its
        // terminating nul.
        result = RegSetValueEx(hkey, inPropertyName, 0, REG_VALUE_TYPE.REG_SZ, inPropertyValue, (uint)(System.Text.Encoding.Default.GetByteCount(inPropertyValue) + 1));
        if (result != 0)
        {
          throw new System.Configuration.Install.InstallException(String.Format("Unable to write value {0} to registry key {1}. {2}", inPropertyName, inKeyName, Win32Error.GetLastMessage(result)));
        }
      }

      // Notify change
      Win32Notifications.RegistryKeyChanged(inKeyName);
    }

    finally
    {
      if (hkey != 0)
      {
        RegCloseKey(hkey);
      }
    }
  }

  /// <summary>
  /// SetRegKey sets specified property to specified key
  /// </summary>
  /// <param name="inHive">Hive to be where we search from</param>
  /// <param name="inKeyName">Key name to be searched</param>
  /// <param name="inCreateKey">Set to true if key is to be created</param>
  /// <param name="in32or64key">Determines if 32 or 64bit key value is searched for</param>
  /// <param name="inPropertyName">Name of the property to be set</param>
  /// <param name="inPropertyValue">The new property value</param>
  private static void SetRegKey(Win32RegHive inHive, string inKeyName, bool inCreateKey, Win32RegSAM in32or64key, string inPropertyName, uint inPropertyValue)
  {
    uint hkey = 0;
  
    try
    {
      int result;
      uint disposition = 0;
      Int32 samopen = (Int32)Win32RegSAM.StandardRightsRead | (Int32)Win32RegSAM.SetValue | (int)in32or64key;
      if (inCreateKey)
      {
        samopen |= (Int32)Win32RegSAM.CreateSubKey;
        result = RegCreateKeyEx(inHive.Id, inKeyName, 0, String.Empty, 0, samopen, UIntPtr.Zero, out hkey, out disposition);
      }
      else
      {
        result = RegOpenKeyEx(inHive.Id, inKeyName, 0, samopen, out hkey);
      }
      if (result != 0)
      {
        throw new System.Configuration.Install.InstallException(String.Format("Unable to open/create registry key {0} for writing. {1}", inKeyName, Win32Error.GetLastMessage(result)));
      }

      if (result == 0)
      {
        // Four bytes, matching REG_DWORD.
        int propdatalen = Marshal.SizeOf(typeof(int));
        IntPtr pfile = Marshal.AllocHGlobal(propdatalen);
        // Cast to int keeps the bit pattern, so values above int.MaxValue are stored unchanged.
        Marshal.WriteInt32(pfile, (int)inPropertyValue);

        // Try setting the value
        result = RegSetValueEx(hkey, inPropertyName, 0, REG_VALUE_TYPE.REG_DWORD, pfile, propdatalen);
        // Freed before the result check, so the buffer is released even if the write failed.
        Marshal.FreeHGlobal(pfile);
        if (result != 0)
        {
          throw new System.Configuration.Install.InstallException(String.Format("Unable to write value {0} to registry key {1}. {2}", inPropertyName, inKeyName, Win32Error.GetLastMessage(result)));
        }
      }

      // Notify change
      Win32Notifications.RegistryKeyChanged(inKeyName);
    }

    finally
    {
      if (hkey != 0)
      {
        RegCloseKey(hkey);
      }
    }
  }



  /// <summary>
  /// DelRegKey32 deletes exisiting registry key from native 32bit registry
  /// 
  /// In 64bit OS operates on 32bit registry
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="parentKeyName">Key under which the subkey should be accessed</param>
  /// <param name="keyName">Key which should be deleted</param>
  public static void DelRegKey32(Win32RegHive inHive, string parentKeyName, string keyName)
  {
    DelRegKey(inHive, parentKeyName, Win32RegSAM.WOW64_32Key, keyName);
  }

  /// <summary>
  /// DelRegKey64 deletes exisiting registry key
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="parentKeyName">Key under which the subkey should be accessed</param>
  /// <param name="keyName">Key which should be deleted</param>
  public static void DelRegKey64(Win32RegHive inHive, string parentKeyName, string keyName)
  {
    DelRegKey(inHive, parentKeyName, Win32RegSAM.WOW64_64Key, keyName);
  }


  /// <summary>
  /// DelRegKey deletes exisiting registry key
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="parentKeyName">Key under which the subkey should be accessed</param>
  /// <param name="keyName">Key which should be deleted</param>
  private static void DelRegKey(Win32RegHive inHive, string parentKeyName, Win32RegSAM in32or64key, string keyName)
  {
    uint hkey = 0;
  
    try
    {
      int result;
      // Delete is requested on the parent; the view flag must also be passed to RegDeleteKeyEx
      // below.
      Int32 samopen = (Int32)Win32RegSAM.Delete | (Int32)Win32RegSAM.StandardRightsRead | (Int32)Win32RegSAM.SetValue | (int)in32or64key;
      result = RegOpenKeyEx(inHive.Id, parentKeyName, 0, samopen, out hkey);
      switch (result)
      {
      case 0:
        // Open succeeded -- delete the sub-key
        if (result == 0)
        {
          // RegDeleteKeyEx deletes only keys without sub-keys; a key that still has children gives
          // an error and an exception.
          result = RegDeleteKeyEx(hkey, keyName, (int)in32or64key, 0);
          switch (result)
          {
          case 0:
          // Error 2 or 3 means the key is already gone, which makes repeated uninstalls succeed.
          case 2:     // File not found -- consider as a success - sub-key does not exist...
          case 3:     // Path not found -- consider as a success - as Win8 returns 3 (Path not found) instead of 2 (File not found)
            break;

          default:
            throw new System.Configuration.Install.InstallException(String.Format("Unable to delete key {0}\\{1}. {2}", parentKeyName, keyName, Win32Error.GetLastMessage(result)));
          }
        }

        // Broadcasts the last part of both names after any successful open, even when nothing was
        // deleted.
        Win32Notifications.RegistryKeyChanged(parentKeyName);
        Win32Notifications.RegistryKeyChanged(keyName);
        break;
      // A missing parent is not an error, so deleting again is harmless.
      case 2:         // File not found -- parent key does not exist
      case 3:         // Win8 returns 3 (Path not found) instead of 2 (File not found) -- consider as a success - sub-key does not exist...
        break;
      default:
        throw new System.Configuration.Install.InstallException(String.Format("Unable to open registry key {0} for sub-key deletetion. {1}", parentKeyName, Win32Error.GetLastMessage(result)));
      }
    }

    finally
    {
      if (hkey != 0)
      {
        RegCloseKey(hkey);
      }
    }
  }



  /// <summary>
  /// DelRegValue32 deletes exisiting reqistry value from native 32bit registry
  /// 
  /// In 64bit OS operates on 32bit registry
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="parentKeyName">Key which value to be deleted</param>
  /// <param name="valueName">Value to be deleted from the key</param>
  public static void DelRegValue32(Win32RegHive inHive, string parentKeyName, string valueName)
  {
    DelRegValue(inHive, parentKeyName, Win32RegSAM.WOW64_32Key, valueName);
  }

  /// <summary>
  /// DelRegValue64 deletes exisiting reqistry value
  /// 
  /// In 64bit OS operates on 64bit registry
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="parentKeyName">Key which value to be deleted</param>
  /// <param name="valueName">Value to be deleted from the key</param>
  public static void DelRegValue64(Win32RegHive inHive, string parentKeyName, string valueName)
  {
    DelRegValue(inHive, parentKeyName, Win32RegSAM.WOW64_64Key, valueName);
  }

  /// <summary>
  /// DelRegValue deletes exisiting registry value from specified registry
  /// </summary>
  /// <param name="inHive">Hive to be searched from</param>
  /// <param name="parentKeyName">Key which value to be deleted</param>
  /// <param name="valueName">Value to be deleted from the key</param>
  private static void DelRegValue(Win32RegHive inHive, string parentKeyName, Win32RegSAM in32or64key, string valueName)
  {
    uint hkey = 0;
  
    try
    {
      int result;
      // SetValue access is enough to delete a value; Delete is only needed for deleting keys.
      Int32 samopen = (Int32)Win32RegSAM.StandardRightsRead | (Int32)Win32RegSAM.SetValue | (int)in32or64key;
      result = RegOpenKeyEx(inHive.Id, parentKeyName, 0, samopen, out hkey);
      switch (result)
      {
      case 0:
        // Open succeeded -- delete the value
        if (result == 0)
        {
          // A missing value (2) is accepted, so deleting a value twice causes no error.
          result = RegDeleteValue(hkey, valueName);
          switch (result)
          {
          case 0:
          case 2:     // File not found -- consider as a success -- value does not exist...
          case 3:     // Path not found -- consider as a success - as Win8 returns 3 (Path not found) instead of 2 (File not found)
            break;

          default:
            throw new System.Configuration.Install.InstallException(String.Format("Unable to delete key value \"{0}\" from key {1}. {2}", valueName, parentKeyName, Win32Error.GetLastMessage(result)));
          }
        }

        // Broadcast after every successful open, even when the value did not exist.
        Win32Notifications.RegistryKeyChanged(parentKeyName);
        break;
      case 2:         // File not found -- key does not exist
      case 3:         // Win8 returns 3 (Path not found) instead of 2 (File not found) -- consider as a success - sub-key does not exist...
        break;
      default:
        throw new System.Configuration.Install.InstallException(String.Format("Unable to open registry key {0} for sub-key deletetion. {1}", parentKeyName, Win32Error.GetLastMessage(result)));
      }
    }

    finally
    {
      if (hkey != 0)
      {
        RegCloseKey(hkey);
      }
    }
  }


  #endregion

}
}
