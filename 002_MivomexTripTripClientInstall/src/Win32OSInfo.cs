// Win32OSInfo
//
// Facts about the operating system the installer runs on.

using System;


namespace Mivomex.Trip.TripClient.Install
{
/// <summary>
/// Facts about the operating system the installer runs on.
/// </summary>
internal class Win32OSInfo
{
  /// <summary>
  /// True on a 64-bit operating system, also when this process runs as 32-bit under WOW64, so the
  /// caller knows that the registry has both a 32-bit and a 64-bit view.
  /// </summary>
  public static bool Is64BitOperatingSystem()
  {
    return Environment.Is64BitOperatingSystem;
  }
}
}
