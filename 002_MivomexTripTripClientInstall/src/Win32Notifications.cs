/*
 * Tells running programs that settings changed by broadcasting WM_SETTINGCHANGE to all top-level
 * windows, either with "Environment" or with the last segment of a registry key name. Each send
 * uses SMTO_ABORTIFHUNG and a 5000 ms timeout, so a hung window cannot hold the caller for long,
 * and the return code and result are not checked.
 */
using System;
using System.Runtime.InteropServices;


namespace Mivomex.Trip.TripClient.Install
{
internal class Win32Notifications
{
  [DllImport("user32.dll", EntryPoint="SendMessageTimeout", CharSet=CharSet.Auto, SetLastError=true)]
  internal static extern UInt32 SendMessageTimeoutText (UInt32 hWnd, int Msg, int countOfChars, string text, SendMessageTimeoutFlags flags, UInt32 uTimeout, out IntPtr result);

  internal enum SendMessageTimeoutFlags : int
  {
    SMTO_NORMAL           = 0x0,
    SMTO_BLOCK            = 0x1,
    SMTO_ABORTIFHUNG      = 0x2,
    SMTO_NOTIMEOUTIFNOTHUNG = 0x8,
    SMTO_ERRORONEXIT      = 0x20
  }
  private const UInt32 HWND_BROADCAST      = 0xffff;
  private const int    WM_SETTINGCHANGE    = 0x001a;


  public static void EnvironmentChanged()
  {
    IntPtr result;
    SendMessageTimeoutText(HWND_BROADCAST, WM_SETTINGCHANGE, 0, "Environment", SendMessageTimeoutFlags.SMTO_ABORTIFHUNG, 5000, out result);
  }

  /// <summary>
  /// Only the text after the last backslash is broadcast, e.g. "SOFTWARE\Mivomex\TRIPclient" gives
  /// "TRIPclient".
  /// </summary>
  public static void RegistryKeyChanged(string keyname)
  {
    string name;
    IntPtr result;

    // Get last entry
    int lastslash = keyname.LastIndexOf('\\');
    // Only a backslash after the first character splits the name: "A\B" gives "B", "A\" gives an
    // empty name, while "\B" or a name without any backslash is sent whole.
    if (lastslash > 0)
    {
      name = keyname.Substring(lastslash+1);
    }
    else
    {
      name = keyname;
    }

    SendMessageTimeoutText(HWND_BROADCAST, WM_SETTINGCHANGE, 0, name, SendMessageTimeoutFlags.SMTO_ABORTIFHUNG, 5000, out result);
  }
}
}
