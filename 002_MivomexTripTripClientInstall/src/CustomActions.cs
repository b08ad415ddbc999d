/*
 * Helpers for an installer's custom actions. ErrorLog keeps one static list of entries for the
 * whole install. Entries can be written to a text file or shown in InstallErrorDialog, and the
 * dialog shows only entries added after the last checkpoint. MsiHelper walks the installed MSI
 * products through msi.dll, matches them by publisher and product-name substrings, and can
 * uninstall a match through msiexec. Path edits a cached copy of the system or user PATH registry
 * value, and nothing is written back until Save is called. ServicesFile appends a line to the
 * Windows services file when the service is missing, and TopMessageBox shows a message box owned
 * by a small topmost form.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Configuration.Install;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Management;
using System.IO;
using System.Security.Principal;
using Microsoft.Win32;

namespace Mivomex.Trip.TripClient.Install
{
    /// <summary>
    /// This class is used to let user know about serious install errors and warnings.
    /// The user should get a chance to abort a corrupt install before ending up with
    /// bunch of Microsoft specific error pop-ups.
    /// </summary>
    public class ErrorLog
    {
        /// <summary>
        /// Warning, Error and Fatal count as problems in WarningAndErrorCount, HasWarningsOrErrors
        /// and the filtered Show. Information is the only level that never counts.
        /// </summary>
        public enum Level
        {
            Fatal,
            Error,
            Warning,
            Information
        }

        /// <summary>
        /// One log record: a level, a message and an optional exception. It renders the same
        /// sections either as an RTF document (DetailsAsRTF) or as plain CRLF text (Details).
        /// </summary>
        public class Entry
        {
            /// <summary>
            /// The Error default is overwritten by every constructor.
            /// </summary>
            private Level level = ErrorLog.Level.Error;
            private string message;
            private Exception exception;

            public Entry(Level level, string message)
            {
                this.level = level;
                this.message = message;
                this.exception = null;
            }

            /// <summary>
            /// The message is copied from the exception, so the message and the exception text are
            /// equal, and the renderers then skip the separate "Exception Message" section.
            /// </summary>
            public Entry(Level level, Exception x)
            {
                this.level = level;
                this.message = x.Message;
                this.exception = x;
            }

            /// <summary>
            /// x may be null. In that case the entry renders like a message-only entry, with a
            /// heading chosen from its level.
            /// </summary>
            public Entry(Level level, string message, Exception x)
            {
                this.level = level;
                this.message = message;
                this.exception = x;
            }

            public Level Level { get { return level; } }
            public string Message{get { return message; }}
            /// <summary>
            /// True only when an exception is attached. A message alone does not count.
            /// </summary>
            public bool HasDetails{get { return this.exception != null; }}
        
            /// <summary>
            /// Appends a bold heading in font f1, then the content in font f0 as its own paragraph.
            /// For example, content "a{b}\r\nc" is emitted as a\{b\}\line c.
            /// </summary>
            private void RenderRTFSection(StringBuilder sb, string name, string content)
            {
                sb.Append("{\\pard\\f1\\b\n");
                sb.Append(name);
                sb.Append("\n\\line\\par} ");

                StringBuilder escaped = new StringBuilder();
                foreach (char c in content)
                {
                    switch (c)
                    {
                        // Carriage returns are dropped, so a CRLF pair produces a single RTF line
                        // break from its LF.
                        case '\r' : //ignore
                            break;
                        case '\n' :
                            escaped.Append("\\line ");
                            break;
                        // Backslash and braces are RTF control characters, so they are escaped
                        // with a backslash to appear literally in the text.
                        case '\\' :
                        case '{' :
                        case '}' :
                            escaped.Append('\\');
                            escaped.Append(c);
                            break;
                        default :
                            escaped.Append(c);
                            break;
                    }       
                }

                sb.Append("{\\pard\\f0\\plain\n");
                sb.Append(escaped.ToString());
                sb.Append("\n\\line\\line\\par}\n");
            }

            /// <summary>
            /// Builds a complete RTF document: a header with a two-font table, the sections chosen
            /// below, a spacer paragraph and the closing brace. Font f0 is Courier New for the body
            /// and f1 is Helvetica for the headings.
            /// </summary>
            public string DetailsAsRTF
            {
                get
                {
                    StringBuilder sb = new StringBuilder();

                    sb.Append("{\\rtf1\\ansi");
                    // The ANSI code page of this machine is written as the document's code page,
                    // so non-ASCII characters in the messages are read with the same code page
                    // that produced them.
                    sb.AppendFormat("\\ansicpg{0}",System.Text.Encoding.Default.CodePage);
                    sb.Append("\\uc1\\deff0");
                    sb.Append("{\\fonttbl{\\f0\\fmodern Courier New\\fprq1\\pnfs20;}"); //fmodern Courier New
                    sb.Append("{\\f1\\fswiss Helvetica\\fprq2\\pnfs32;}");               //fswiss Helvetica
                    sb.Append("}\n");

                    // With an exception the section order is fixed: class, message, and then the
                    // exception message only when it differs from the message. After that come
                    // HelpLink, Source, StackTrace and TargetSite, each skipped when it is null or
                    // empty.
                    if (this.exception != null)
                    {
                        RenderRTFSection(sb, "Exception Class", this.exception.GetType().FullName);
                        RenderRTFSection(sb, "Error Message", message);
                        if (!message.Equals(this.exception.Message))
                            RenderRTFSection(sb, "Exception Message", this.exception.Message);

                        if (this.exception.HelpLink != null && this.exception.HelpLink.Length > 0)
                            RenderRTFSection(sb, "HelpLink", this.exception.HelpLink);
                        if (this.exception.Source != null && this.exception.Source.Length > 0)
                            RenderRTFSection(sb, "Source", this.exception.Source);
                        if (this.exception.StackTrace != null && this.exception.StackTrace.Length > 0)
                            RenderRTFSection(sb, "StackTrace", this.exception.StackTrace);
                        if (this.exception.TargetSite != null)
                            RenderRTFSection(sb, "TargetSite", this.exception.TargetSite.ToString());
                    }
                    else
                    {
                        // Without an exception there is one section, and only its heading depends
                        // on the level. Information falls to the default branch.
                        switch (level)
                        {
                            case Level.Warning:
                                RenderRTFSection(sb, "Warning Message", message);
                                break;
                            case Level.Error:
                                RenderRTFSection(sb, "Error Message", message);
                                break;
                            case Level.Fatal:
                                RenderRTFSection(sb, "Fatal Error Message", message);
                                break;
                            default:
                                RenderRTFSection(sb, "Information Message", message);
                                break;
                        }
                    }

                    // A blank spacer paragraph is added after the last section, before the
                    // document brace is closed.
                    sb.Append("{\\pard\\f0\\plain\n");
                    sb.Append("   ");
                    sb.Append("\n\\line\\line\\par}\n");

                    sb.Append("}");

                    return sb.ToString();
                }
            }

            /// <summary>
            /// Plain-text form of DetailsAsRTF with the same sections and conditions. Each heading
            /// is followed by " ---" and then the value on its own line.
            /// </summary>
            public string Details
            {
                get
                {
                    StringBuilder sb = new StringBuilder();

                    if (this.exception != null)
                    {
                        sb.AppendFormat("Exception Class ---\n{0}\n", this.exception.GetType().FullName);

                        sb.AppendFormat("\nError Message ---\n{0}\n", message);
                        if (!message.Equals(this.exception.Message))
                            sb.AppendFormat("\nException Message ---\n{0}\n", this.exception.Message);

                        if (this.exception.HelpLink != null && this.exception.HelpLink.Length > 0)
                            sb.AppendFormat("\nHelpLink ---\n{0}\n", this.exception.HelpLink);
                        if (this.exception.Source != null && this.exception.Source.Length > 0)
                            sb.AppendFormat("\nSource ---\n{0}\n", this.exception.Source);
                        if (this.exception.StackTrace != null && this.exception.StackTrace.Length > 0)
                            sb.AppendFormat("\nStackTrace ---\n{0}\n", this.exception.StackTrace);
                        if (this.exception.TargetSite != null)
                            sb.AppendFormat("\nTargetSite ---\n{0}\n", this.exception.TargetSite.ToString());
                    }
                    else
                    {
                        switch (level)
                        {
                            case Level.Warning:
                                sb.AppendFormat("Warning Message ---\n{0}\n", message);
                                break;
                            case Level.Error:
                                sb.AppendFormat("Error Message ---\n{0}\n", message);
                                break;
                            case Level.Fatal:
                                sb.AppendFormat("Fatal Error Message ---\n{0}\n", message);
                                break;
                            default:
                                sb.AppendFormat("Information Message ---\n{0}\n", message);
                                break;
                        }
                    }

                    sb.Append("\n");

                    // The text is built with LF only and converted at the end, so every LF,
                    // including those inside the message or the stack trace, becomes CRLF.
                    sb.Replace("\n", "\r\n");

                    return sb.ToString();
                }
            }
        }

        //A global error log from custom actions
        static List<Entry> entries = new List<Entry>();

        /// <summary>
        /// Index of the first entry that Show displays. SetCheckpoint sets it and Clear resets it
        /// to 0. WarningAndErrorCount, HasWarningsOrErrors, Count and WriteFile ignore it and
        /// always cover the whole list.
        /// </summary>
        static int checkpoint = 0;

        public static void Add(Entry entry)
        {
            entries.Add(entry);
        }

        /// <summary>
        /// The Add helpers only choose the level and pass the arguments to the matching Entry
        /// constructor, so a null exception gives a message-only entry.
        /// </summary>
        public static void AddFatal(string message, Exception x)
        {
            entries.Add(new Entry(Level.Fatal, message , x));
        }

        public static void AddError(string message, Exception x)
        {
            entries.Add(new Entry(Level.Error, message , x));
        }

        public static void AddError(Exception x)
        {
            entries.Add(new Entry(Level.Error, x));
        }

        public static void AddWarning(string message, Exception x)
        {
            entries.Add(new Entry(Level.Warning, message , x));
        }
        
        public static void AddWarning(string message)
        {
            entries.Add(new Entry(Level.Warning, message , null));
        }
        
        public static void AddInfo(string message)
        {
            entries.Add(new Entry(Level.Information, message, null));
        }

        /// <summary>
        /// Marks the current end of the list. For example, with 3 entries the checkpoint becomes 3;
        /// if two entries are then added, Show considers only indexes 3 and 4.
        /// </summary>
        public static void SetCheckpoint()
        {
            checkpoint = entries.Count;
        }

        /// <summary>
        /// Counts entries of Warning, Error or Fatal level across the whole list, including entries
        /// before the checkpoint.
        /// </summary>
        public static int WarningAndErrorCount 
        {
            get 
            {
                int count = 0;
                foreach (Entry e in entries)        
                    if( e.Level == Level.Error || e.Level == Level.Fatal || e.Level == Level.Warning )
                        ++count;
                return count;
            }
        }

        /// <summary>
        /// Same test as WarningAndErrorCount, but it returns at the first match instead of
        /// counting.
        /// </summary>
        public static bool HasWarningsOrErrors
        {
            get
            {
                foreach (Entry e in entries)
                    if (e.Level == Level.Error || e.Level == Level.Fatal || e.Level == Level.Warning)
                        return true;
                return false;
            }
        }

        /// <summary>
        /// The checkpoint is reset along with the list, so it can never point past the end of an
        /// emptied log.
        /// </summary>
        public static void Clear()
        {
            entries.Clear();
            checkpoint = 0;
        }

        public static int Count
        {
            get
            {
                return entries.Count;
            }
        }

        /// <summary>
        /// Creates or truncates the file and writes a header with the local time. Each entry's
        /// Details text follows, with a separator line after it. Any exception is swallowed, so
        /// callers cannot tell whether the file was written.
        /// </summary>
        public static void WriteFile(string filename)
        {
            try
            {
                System.IO.FileStream fs = new System.IO.FileStream(filename, System.IO.FileMode.Create, System.IO.FileAccess.Write);
                System.IO.StreamWriter sw = new System.IO.StreamWriter(fs);
                sw.WriteLine();
                sw.WriteLine("[INSTALL LOG: " + DateTime.Now.ToString() + "]");
                sw.WriteLine();

                foreach(ErrorLog.Entry entry in entries)
                {
                    // Details already ends with an empty line, so a blank line separates each
                    // entry from its separator.
                    sw.WriteLine(entry.Details);
                    sw.WriteLine("----------------------------------------------------------------------");
                }

                sw.Flush();
                sw.Close();
            }
            catch (Exception)
            {}
        }

        /// <summary>
        /// Three cases. With warningsAndErrorsOnly, only problem entries from the checkpoint onward
        /// are shown. Otherwise, with a checkpoint set, every entry from it onward is shown.
        /// Otherwise the whole list is shown. No dialog is created when nothing qualifies.
        /// </summary>
        public static void Show(bool warningsAndErrorsOnly)
        {
            if (warningsAndErrorsOnly)
            {
                List<Entry> toBeShown = new List<Entry>();

                // Example: the checkpoint is 2 and the entries are Info, Error, Warning, Info.
                // Only index 2 (the Warning) passes the filter.
                for (int i = checkpoint; i < entries.Count; ++i)
                {
                    Entry entry = entries[i];
                    if (entry.Level == Level.Warning || entry.Level == Level.Error || entry.Level == Level.Fatal)
                        toBeShown.Add(entry);
                }

                if (toBeShown.Count > 0)
                {
                    InstallErrorDialog dialog = new InstallErrorDialog();
                    dialog.ShowErrorLog(toBeShown);
                }
            }
            else if (checkpoint > 0)
            {
                List<Entry> toBeShown = new List<Entry>();
                for (int i = checkpoint; i < entries.Count; ++i)
                    toBeShown.Add(entries[i]);

                if (toBeShown.Count > 0)
                {
                    InstallErrorDialog dialog = new InstallErrorDialog();
                    dialog.ShowErrorLog(toBeShown);
                }
            }
            else if (entries.Count > 0)
            {
                InstallErrorDialog dialog = new InstallErrorDialog();
                // The static list itself is handed to the dialog, rather than a copy.
                dialog.ShowErrorLog(entries);
            }
        }
    }


    /// <summary>
    /// Wraps msi.dll calls that enumerate installed products and read their properties. A product
    /// is identified by its product-code string.
    /// </summary>
    class MsiHelper
    {
        /// <summary>
        /// MsiEnumProducts writes the product code at the given index into the buffer. It returns 0
        /// while products remain and ERROR_NO_MORE_ITEMS after the last one.
        /// </summary>
        [DllImport("msi.dll", SetLastError = true)]
        static extern int MsiEnumProducts(int iProductIndex, StringBuilder lpProductBuf);

        [DllImport("msi.dll", SetLastError = true)]
        static extern int MsiGetProductInfo(string product, string property,
           StringBuilder value, ref UInt32 size);

        [DllImport("msi.dll", SetLastError = true)]
        static extern int MsiInstallProduct(string package, string cmdline);

        /// <summary>
        /// Property names passed to MsiGetProductInfo to read a product's publisher, display name
        /// and cached package path.
        /// </summary>
        static readonly String INSTALLPROPERTY_PUBLISHER = "Publisher";
        static readonly String INSTALLPROPERTY_INSTALLEDPRODUCTNAME = "InstalledProductName";
        static readonly String INSTALLPROPERTY_LOCALPACKAGE = "LocalPackage";

        /// <summary>
        /// Win32 error codes returned by the msi.dll calls. The loops here compare only against
        /// ERROR_SUCCESS.
        /// </summary>
        private enum MSI_ERROR : int
        {
            ERROR_SUCCESS = 0,
            ERROR_MORE_DATA = 234,
            ERROR_NO_MORE_ITEMS = 259,
            ERROR_INVALID_PARAMETER = 87,
            ERROR_BAD_CONFIGURATION = 1610
        };

        /// <summary>
        /// Enumerates products from index 0 until MsiEnumProducts stops returning success. It
        /// returns true at the first product whose lowercase publisher and lowercase name both
        /// contain one of the listed substrings, and false otherwise.
        /// </summary>
        public static Boolean IsTripClientInstalled
        {
            get
            { 
                StringBuilder productCode = new StringBuilder(128);
                StringBuilder productName = new StringBuilder(256);
                StringBuilder productPublisher = new StringBuilder(256);

                MSI_ERROR msiError = MSI_ERROR.ERROR_SUCCESS;
                
                int iProductIndex = 0;
                while ((msiError = (MSI_ERROR)MsiEnumProducts(iProductIndex, productCode)) == MSI_ERROR.ERROR_SUCCESS)
                {
                    // The buffers are emptied for each product, so the comparisons start from
                    // empty text. The return codes of MsiGetProductInfo are not checked.
                    if (productPublisher.Length > 0)
                        productPublisher.Remove(0, productPublisher.Length);
                    if (productName.Length > 0)
                        productName.Remove(0, productName.Length);

                    // The size is passed in as the buffer capacity in characters and is updated by
                    // the call, so it is reset before each query.
                    uint size = 256;
                    MsiGetProductInfo(productCode.ToString(), INSTALLPROPERTY_PUBLISHER, productPublisher, ref size);

                    size = 256;
                    MsiGetProductInfo(productCode.ToString(), INSTALLPROPERTY_INSTALLEDPRODUCTNAME, productName, ref size);

                    string owner_lower = productPublisher.ToString().ToLower();
                    string product_name_lower = productName.ToString().ToLower();

                    // Both conditions must hold: a matching publisher with a non-matching name, or
                    // the reverse, does not count.
                    if ((owner_lower.Contains("bramezo") || owner_lower.Contains("telrano") || owner_lower.Contains("mivomex")))
                    {
                        if (product_name_lower.Contains("tripclient") || product_name_lower.Contains("trip@client"))
                        {
                            return true;
                        }
                    }
                    
                    ++iProductIndex;
                }
                return false;
            }
        }

        /// <summary>
        /// Uses the same scan and match rules as IsTripClientInstalled. Only the first matching
        /// product is uninstalled, and its result is returned; false means no product matched or
        /// the uninstall failed.
        /// </summary>
        public static Boolean UninstallTripClient()
        {
            StringBuilder productCode = new StringBuilder(128);
            StringBuilder productName = new StringBuilder(256);
            StringBuilder productPublisher = new StringBuilder(256);
            StringBuilder productLocalPackage = new StringBuilder(2048);
            
            MSI_ERROR msiError = MSI_ERROR.ERROR_SUCCESS;

            int iProductIndex = 0;
            while ((msiError = (MSI_ERROR)MsiEnumProducts(iProductIndex, productCode)) == MSI_ERROR.ERROR_SUCCESS)
            {
                if (productPublisher.Length > 0)
                    productPublisher.Remove(0, productPublisher.Length);
                if (productName.Length > 0)
                    productName.Remove(0, productName.Length);
                if( productLocalPackage.Length > 0)
                    productLocalPackage.Remove(0, productLocalPackage.Length);

                uint size = 256;
                MsiGetProductInfo(productCode.ToString(), INSTALLPROPERTY_PUBLISHER, productPublisher, ref size);

                size = 256;
                MsiGetProductInfo(productCode.ToString(), INSTALLPROPERTY_INSTALLEDPRODUCTNAME, productName, ref size);

                size = 2048;
                MsiGetProductInfo(productCode.ToString(), INSTALLPROPERTY_LOCALPACKAGE, productLocalPackage, ref size);

                string owner_lower = productPublisher.ToString().ToLower();
                string product_name_lower = productName.ToString().ToLower();

                if ((owner_lower.Contains("bramezo") || owner_lower.Contains("telrano") || owner_lower.Contains("mivomex")))
                {
                    if (product_name_lower.Contains("tripclient") || product_name_lower.Contains("trip@client"))
                    {
                        return Uninstall(productCode.ToString());
                    }
                }
                ++iProductIndex;
            }
            return false;
        }

        /// <summary>
        /// Runs msiexec with /uninstall and the product code, using the /qb basic UI. For example,
        /// a code "{X}" gives the arguments "/uninstall {X} /qb". The call blocks until msiexec
        /// exits.
        /// </summary>
        private static Boolean Uninstall(string guid)
        {
            string args = "/uninstall " + guid + " /qb";

            ProcessStartInfo si = new ProcessStartInfo("msiexec.exe", args);

            Process p = Process.Start(si);
            p.WaitForInputIdle();
            p.WaitForExit();

            int exitCode = p.ExitCode;
            p.Close();

            // Success is reported only for exit code 0, so any other code, including the ones
            // msiexec uses for a required restart, yields false.
            return exitCode == 0;
        }
    }

    /// <summary>
    /// In-memory copy of one PATH registry value, held both as a string and as a list of elements.
    /// Add, Insert, Remove and DeleteFromPath keep the two in step and set m_modified. Only Save or
    /// SaveNoFail write back, and only when the flag is set.
    /// </summary>
    class Path
    {
        /// <summary>
        /// Created on first access through SystemPath or UserPath. Each one keeps its registry key
        /// open for writing for the life of the process.
        /// </summary>
        private static Path m_sysPath;
        private static Path m_userPath;
        private bool m_modified;
        private RegistryKey m_envkey;
        private string m_strPath;
        private List<String> m_pathList;

        /// <summary>
        /// Specifies whether this class deals with system or user path.
        /// Reads the path from the registry to the m_strPath member.
        /// </summary>
        /// <param name="sysPath"></param>
        private Path(bool sysPath)
        {
            // Both keys are opened writable, so the system scope needs rights to write under
            // HKEY_LOCAL_MACHINE.
            if (sysPath)
                m_envkey = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Control\Session Manager\Environment", true);
            else
                m_envkey = Registry.CurrentUser.OpenSubKey("Environment", true);

            // DoNotExpandEnvironmentNames keeps references such as %SystemRoot% unexpanded, so
            // they are written back unchanged. A missing value reads as "", which splits into a
            // list with one empty element.
            m_strPath = (string)m_envkey.GetValue("Path", "", RegistryValueOptions.DoNotExpandEnvironmentNames);
            // Empty elements are kept. For example, "C:\a;C:\b;" splits into "C:\a", "C:\b" and
            // "".
            m_pathList = new List<String>(m_strPath.Split(';'));
        }

        /// <summary>
        /// Provides the system Path object.
        /// </summary>
        public static Path SystemPath
        {
            get
            {
                if (m_sysPath == null)
                    m_sysPath = new Path(true);   //system path
                return m_sysPath;
            }
        }

        /// <summary>
        /// Provides the user Path object.
        /// </summary>
        public static Path UserPath
        {
            get
            {
                if (m_userPath == null)
                    m_userPath = new Path(false);   //user path
                return m_userPath;
            }
        }

        /// <summary>
        /// Gets or sets the whole PATH.
        /// </summary>
        public string PATH
        {
            // Setting replaces only the string. The element list and the modified flag are left as
            // they are, so Save writes the new string only if the flag is already set, and the
            // next Add, Insert, Remove or DeleteFromPath call rebuilds the string from the list.
            get
            {
                return m_strPath;
            }
            set
            {
                m_strPath = value;
            }
        }

        /// <summary>
        /// Adds the pathElement to the end of the Path member.
        /// </summary>
        /// <param name="pathElement"></param>
        public void Add(string pathElement)
        {
            // avoid duplicates (note that not all path elements end in '\\'
            foreach (string path in m_pathList)
                if (path != null && path.Equals(pathElement, StringComparison.CurrentCultureIgnoreCase))
                    return;

            // The whole string is rebuilt from the list after each change, joined with ';'.
            m_pathList.Add(pathElement);
            m_strPath = String.Join(";", m_pathList.ToArray());
            m_modified = true;
        }

        /// <summary>
        /// Inserts the pathElement to the beginning of the Path member.
        /// </summary>
        /// <param name="pathElement"></param>
        public void Insert(string pathElement)
        {
            // avoid duplicates (note that not all path elements end in '\\'
            foreach (string path in m_pathList)
                if (path != null && path.Equals(pathElement, StringComparison.CurrentCultureIgnoreCase))
                    return;

            // Placing the element first means it is searched before every existing element.
            m_pathList.Insert(0, pathElement);
            m_strPath = String.Join(";", m_pathList.ToArray());
            m_modified = true;
        }

        /// <summary>
        /// Removes the pathElement from the Path member or indicates that it wasn't there.
        /// </summary>
        /// <param name="pathElement"></param>
        /// <returns></returns>
        public bool Remove(string pathElement)
        {
            // Every element equal to pathElement, ignoring case, is removed. For example, "A;b;a"
            // with "a" becomes "b".
            bool found = false;

            // remove in reverse order,
            // perhaps the program had been installed multiple times..
            for (int i = m_pathList.Count - 1; i >= 0; --i)
            {
                string path = m_pathList[i];
                if (path.Equals(pathElement, StringComparison.CurrentCultureIgnoreCase))
                {
                    m_pathList.RemoveAt(i);
                    found = true;    
                }
            }

            if (found)
                m_strPath = String.Join(";", m_pathList.ToArray());

            // The flag is only ever set here, never cleared, so an earlier unsaved change is still
            // saved later.
            if (found)
                m_modified = found;

            return found;
        }

        /// <summary>
        /// Checks whether one of the path members has a file named 'filename'.
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        public String FindInPath(String filename)
        {
            // Checks the elements in list order and returns the first element that contains the
            // file, or null. The file name is appended after a backslash.
            foreach (string path in m_pathList)
            {
                if (File.Exists(path + "\\" + filename))
                    return path;
            }
            return null;
        }

        /// <summary>
        /// Saves the (potentially) modified path to the registry.
        /// </summary>
        public bool Save()
        {
            // The value is written as an expandable string so that %...% references are resolved
            // when it is read, and the change is then broadcast. Returns false without writing
            // when nothing changed. Registry exceptions propagate.
            if (m_modified)
            {
                m_envkey.SetValue("Path", m_strPath, RegistryValueKind.ExpandString);
                m_modified = false;
                Win32Notifications.EnvironmentChanged();
                return true;
            }

            return false;
        }

        /// <summary>
        /// Same as Save, but any exception yields false. If SetValue throws, the flag stays set and
        /// a later save can retry. If the notification throws, the value is already written and the
        /// flag is already cleared.
        /// </summary>
        public bool SaveNoFail()
        {
            try
            {
                if (m_modified)
                {
                    m_envkey.SetValue("Path", m_strPath, RegistryValueKind.ExpandString);
                    m_modified = false;
                    Win32Notifications.EnvironmentChanged();
                    return true;
                }
            }
            catch (System.Exception)
            { 
            }
            return false;
        }

        /// <summary>
        /// Restores environment path from the registry.
        /// </summary>
        public void Rollback()
        { 
            // Rereads the registry value, so unsaved edits, including a value set through PATH,
            // are discarded.
            m_strPath = (string)m_envkey.GetValue("Path", "", RegistryValueOptions.DoNotExpandEnvironmentNames);
            m_pathList = new List<String>(m_strPath.Split(';'));
            m_modified = false;
        }

        /// <summary>
        /// Walks the elements from the end and skips any whose lowercase text contains "system32"
        /// or "windows". It removes an element when all the files exist in it (allmustexist) or
        /// when any one does. It does not save.
        /// </summary>
        public void DeleteFromPath(string[] filenames, Boolean allmustexist)
        {
            int i;
            Boolean found = false;
            Boolean ok = false; 

            // remove in reverse order,
            // perhaps the program had been installed multiple times..
            for (int index = m_pathList.Count - 1; index >= 0; --index)
            {
                string path = m_pathList[index];
                if (!(path.ToLower().Contains("system32") || path.ToLower().Contains("windows")))
                {
                    // Example: with files {"a.dll","b.exe"} and an element that holds only a.dll,
                    // the element is kept when allmustexist is true and removed when it is false.
                    if (allmustexist)
                    {
                        i = 0;
                        // The check stops at the first missing file, leaving ok false.
                        do
                        {
                            ok = File.Exists(path + "\\" + filenames[i]);
                            ++i;
                            if (ok == false)
                                break;
                        } while (i < filenames.Length);
                    }
                    else
                    {
                        ok = false;
                        i = 0;
                        // The check stops at the first file found.
                        while (ok == false && i < filenames.Length)
                        {
                            ok = File.Exists(path + "\\" + filenames[i]);
                            ++i;
                        }
                    }
                    
                    if (ok == true)
                    {
                        m_pathList.RemoveAt(index);
                        found = true;
                    }
                }
            }

            if (found)
            {
                m_strPath = String.Join(";", m_pathList.ToArray());
                m_modified = found;
            }
        }
    }
    

    /// <summary>
    /// This class provides the capability of modifying the Windows services file.
    /// This is quite ugly hack as general access to the file isn't provided in any APIs.
    /// </summary>
    public class ServicesFile
    {
        /// <summary>
        /// Uses the services file under %windir%\System32\drivers\etc and throws InstallException
        /// if it is missing. If no line already names the service, it appends one, keeps a backup
        /// and rewrites the whole file.
        /// </summary>
        public static void Add(string servicename, int port, string protocol, string comment)
        {            
            string windir = System.Environment.GetEnvironmentVariable("windir");
            string corefn = windir + @"\System32\drivers\etc\services";

            if (!System.IO.File.Exists(corefn))
                throw new InstallException("Unable to locate services file - cannot configure pctdbs port!");

            bool found = false;

            string[] allLines = System.IO.File.ReadAllLines(corefn);

            foreach (string line in allLines)
            {
                // A line counts as already present if its first field, after leading whitespace,
                // is servicename. When a line is found, the file is left untouched.
                string[] fields = line.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
                // The name comparison is exact and case-sensitive, and the port and protocol are
                // not compared, so an existing entry with a different port or protocol still
                // counts as present.
                if (fields.Length > 0 && fields[0] == servicename)
                {
                    found = true;
                    break;
                }
            }        

            if (!found)
            {
                List<string> newLines = new List<string>(allLines.Length + 1);

                foreach (string line in allLines)
                    newLines.Add(line);

                // For example, ("svc", 5000, "tcp", "note") appends the line "svc
                // 5000/tcp                           #note".
                newLines.Add(
                    String.Format(
                        "{0}          {1}/{2}                           #{3}",
                            servicename,
                            port,
                            protocol,
                            comment));

                // The backup to services.old is made before writing and overwrites any earlier
                // backup.
                System.IO.File.Copy(corefn, String.Format("{0}.old", corefn), true);

                System.IO.File.WriteAllLines(corefn, newLines.ToArray());
            }      
        }
    }

    /// <summary>
    /// This class implements a message box that is TopMost.
    /// This class could be used to display a prompt to user that stays always
    /// on top when the prompt is displayed in a modal install process.
    /// </summary>
    class TopMessageBox
    {
        /// <summary>
        /// Creates a 1x1 form placed from the virtual-screen bounds, shows it and makes it topmost.
        /// The form is passed as the message box owner, so the box opens over a topmost window. The
        /// form is disposed after the box closes, and the user's choice is returned.
        /// </summary>
        public static System.Windows.Forms.DialogResult Show(
            string message,
            string caption,
            System.Windows.Forms.MessageBoxButtons buttons,
            System.Windows.Forms.MessageBoxIcon icon,
            System.Windows.Forms.MessageBoxDefaultButton defaultButton )
        {
            System.Windows.Forms.Form virtualForm = new System.Windows.Forms.Form();
            virtualForm.Size = new System.Drawing.Size(1, 1);
            virtualForm.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            System.Drawing.Rectangle rect = System.Windows.Forms.SystemInformation.VirtualScreen;
            virtualForm.Location = new System.Drawing.Point(rect.Bottom + 10, rect.Right + 10);
            virtualForm.Show();
            virtualForm.Focus();
            virtualForm.BringToFront();
            // TopMost is set after the form is shown and focused, and before the modal box opens,
            // so the box's owner is topmost while the box is up.
            virtualForm.TopMost = true;
            System.Windows.Forms.DialogResult result =
                System.Windows.Forms.MessageBox.Show(virtualForm, message, caption, buttons, icon, defaultButton);
            virtualForm.Dispose();
            return result;
        }
    }

    /// <summary>
    /// Holds the RELEASECODE constant as an internal static value. The constructor does nothing.
    /// </summary>
    class VerInfo
    {
        public VerInfo()
        {
        }
        internal static readonly uint RELEASECODE = 2060000;
    }
}
