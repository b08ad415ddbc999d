// Win32Error
// 
// Get readable data for Win32Api error codes.

using System;
using System.Runtime.InteropServices;


namespace Mivomex.Trip.TripClient.Install
{
/// <summary>
/// Get readable data for Win32Api error codes.
/// </summary>
internal class Win32Error
{
  /// <summary>
  /// SetLastError lets a failure of FormatMessage itself be read with GetLastWin32Error.
  /// </summary>
  [DllImport("kernel32.dll", SetLastError = true)]
  private static extern uint FormatMessage(uint dwFlags, IntPtr lpSource, uint dwMessageId, uint dwLanguageId, ref IntPtr lpBuffer, uint nSize, IntPtr pArguments);
  [DllImport("kernel32.dll", SetLastError = true)]
  private static extern IntPtr LocalFree(IntPtr hMem);

  /// <summary>
  /// With ALLOCATE_BUFFER the system allocates the text, so it must later be released with
  /// LocalFree.
  /// </summary>
  private const uint FORMAT_MESSAGE_ALLOCATE_BUFFER = 0x00000100;
  private const uint FORMAT_MESSAGE_IGNORE_INSERTS  = 0x00000200;
  private const uint FORMAT_MESSAGE_FROM_SYSTEM     = 0x00001000;
  private const uint FORMAT_MESSAGE_ARGUMENT_ARRAY  = 0x00002000;
  private const uint FORMAT_MESSAGE_FROM_HMODULE    = 0x00000800;
  private const uint FORMAT_MESSAGE_FROM_STRING     = 0x00000400;


  /// <summary>
  /// Get readable message for the last Win32Api error
  /// </summary>
  /// <returns>Explanation of the error code</returns>
  public static string GetLastMessage()
  {
    // Must be called right after the failing P/Invoke, before any other call that changes the last
    // error.
    int nLastError = Marshal.GetLastWin32Error();
    return GetLastMessage(nLastError);
  }


  /// <summary>
  /// Takes either a Win32 error code or a registry function result directly; it returns null if no
  /// system text exists for the code.
  /// </summary>
  public static string GetLastMessage(int nLastError)
  {
    IntPtr pLocalBuffer = IntPtr.Zero;
    // Language 0 lets the system choose the message language; IGNORE_INSERTS keeps placeholders
    // such as %1 as plain text.
    uint   nResultCode = FormatMessage(FORMAT_MESSAGE_ALLOCATE_BUFFER | FORMAT_MESSAGE_FROM_SYSTEM | FORMAT_MESSAGE_IGNORE_INSERTS, IntPtr.Zero, (uint)nLastError, 0, ref pLocalBuffer, 0, IntPtr.Zero);
    if (nResultCode == 0)
    {
      return null;
    }

    // Read as ANSI because FormatMessage is declared without CharSet, so the ANSI export is used.
    string sResultMessage = Marshal.PtrToStringAnsi(pLocalBuffer);
    // Releases the buffer allocated by the system; the returned handle is not checked.
    pLocalBuffer = LocalFree(pLocalBuffer);
    return sResultMessage;
  }
}
}
