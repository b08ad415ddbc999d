//   InstallerActions

using System;
using System.Collections;
using System.IO;
using System.Collections.Generic;
using System.Windows.Forms;

using Microsoft.Win32;





namespace Mivomex.Trip.TripClient.Install
{
  /// <summary>
  /// Custom installer actions for installation folder
  /// File actions
  /// Registry actions
  /// Service installation
  /// </summary>
  [System.ComponentModel.RunInstaller(true)]
  public class TripClientInstallerActions : System.Configuration.Install.Installer
  {
    #region ===   Variables  ===

    /// <summary>
    /// Ends with a backslash once LoadParameters has run, so "bin" and log file names can be
    /// appended directly.
    /// </summary>
    private string installdir;  // Target directory
    /// <summary>
    /// True when the UILevel parameter is 3 or less; decides whether the log and message boxes are
    /// shown.
    /// </summary>
    private bool isunattended;  // Indicates if unattended installation

    /// <summary> 
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.IContainer components;    // Container for dispose actions...

    #endregion


    #region ===   Construction and initialization   ===

    /// <summary>
    /// Parameterless constructor used when the installer class is created through RunInstaller.
    /// </summary>
    public TripClientInstallerActions()
    {
      // This call is required by the Windows.Forms Designer.
      InitializeComponent();
    }
    
    /// <summary>
    /// Designer constructor; the instance is added to the given container before components are
    /// created.
    /// </summary>
    public TripClientInstallerActions(System.ComponentModel.IContainer container)
    {
      ///
      /// Required for Windows.Forms Class Composition Designer support
      ///
      container.Add(this);
      InitializeComponent();
    }

    #endregion


    #region ===   General Functions   ===

    /// <summary>
    /// Determines if elevated privileges were granted.
    /// 
    /// Prior to installation the process must be elevated to admin privileges.
    /// It is checked, but always true on Win8, 10
    /// </summary>
    private bool IsAdministrator()
    {
      // Checks the token of the running process, so the result reflects whether the installer
      // process itself was started elevated.
      System.Security.Principal.WindowsIdentity identity = System.Security.Principal.WindowsIdentity.GetCurrent();
      System.Security.Principal.WindowsPrincipal principal = new System.Security.Principal.WindowsPrincipal(identity);
      return principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator);
    }

    /// <summary>
    /// Copies specified file from source to destination
    /// If file doesn't exist, marks up a warning for an update
    /// </summary>
    private void CopyFile(string sourcefile, string destfile)
    {
      // A missing source only adds a warning, so callers continue and the problem shows up in the
      // log.
      FileInfo fi = new FileInfo(sourcefile);
      if (fi.Exists == false)
      {
        ErrorLog.AddWarning( String.Format("Unable to copy {0} to {1} - source file does not exist.", sourcefile, destfile) );
        return;
      }

      // Overwrites an existing destination file.
      File.Copy(sourcefile, destfile, true);
    }

    /// <summary>
    /// Loads install/upgrade/uninstall parameters from Context
    /// </summary>
    private void LoadParameters(bool installing)
    {
      // Check for TARGETDIR -- it indicates and install/enhance/uninstall action
      if (Context.Parameters.ContainsKey("TARGETDIR") == false)
      {
        // Without TARGETDIR there is no folder for PATH changes or log files, so the action stops
        // here.
        throw new System.Configuration.Install.InstallException("TARGETDIR parameter is missing.");
      }
      installdir = Context.Parameters["TARGETDIR"];       // Installation directory
      // Guarantees a trailing separator, e.g. "C:\Prog" becomes "C:\Prog\" and later gives
      // "C:\Prog\bin".
      if (installdir.EndsWith("\\") == false)
      {
        installdir += "\\";
      }


      // Unattended is marked if install:/qn (or similar) is used
      // It is also set if install:/quiet is used...
      int uilevel = 4;
      // A missing or non-numeric UILevel counts as 4, which is treated as interactive.
      if (Context.Parameters.ContainsKey("UILevel"))
      {
        string uilevelstring = Context.Parameters["UILevel"];

        if (int.TryParse(uilevelstring, out uilevel) == false)
        {
          uilevel = 4;
        }
      }


      // UILevel 3 or less means basic or no user interface
      isunattended = uilevel <= 3;
    }

    #endregion


    #region ===   Uninstall   ===

    /// <summary>
    /// Prepares uninstall
    /// Even passive uninstallations require administrator privileges in Windows 8+
    /// </summary>
    protected override void OnBeforeUninstall(IDictionary savedState)
    {
      // Checked before LoadParameters so a non-elevated run fails without reading any parameters.
      if (IsAdministrator() == false)
      {
        throw new System.Configuration.Install.InstallException("Uninstallation of TRIPclient requires administrator privileges.");
      }

      // Runs here and again in Uninstall, so installdir and isunattended are set in both phases.
      LoadParameters(false);                              // Load various parameters

      base.OnBeforeUninstall(savedState);
    }

    /// <summary>
    /// Called by installer to to perform uninstall actions
    /// </summary>
    public override void Uninstall(IDictionary savedState)
    {
      // The log is started before the privilege check so the attempt is recorded even when it is
      // refused.
      ErrorLog.AddInfo("Starting uninstallation actions");

      // Even passive uninstallations require administrator privileges in Windows 8+
      if (IsAdministrator() == false)
      {
        throw new System.Configuration.Install.InstallException("Uninstallation of TRIPclient requires administrator privileges.");
      }


      // Load various parameters
      // We need these, for example to know if installation directory should be removed
      LoadParameters(false);

      // If this fails there's no point to continue at this stage
      // In such a case installation could not been even executed....
      base.Uninstall(savedState);


      // 32bit -- even for 64bit installation
      if (Win32OSInfo.Is64BitOperatingSystem())
      {
        // Both 32 and 64-bit sections
        try
        {
          // On 64-bit Windows the key is deleted from both registry views because Install writes
          // to both.
          Win32Registry.DelRegKey32(Win32RegHive.LocalMachine, @"SOFTWARE\Mivomex", "TRIPclient");
          ErrorLog.AddInfo(@"Deleted 32-bit registry key HKLM\SOFTWARE\Mivomex\TRIPclient");
        }
        catch (Exception ex)
        {
          // Failures are only warnings, so uninstall continues with PATH and logging even if a key
          // remains.
          ErrorLog.AddWarning(@"Unable to delete 32-bit registry key SOFTWARE\Mivomex\TRIPclient", ex);
        }

        try
        {
          // The 64-bit view is tried even if the 32-bit deletion failed; each deletion has its own
          // try block.
          Win32Registry.DelRegKey64(Win32RegHive.LocalMachine, @"SOFTWARE\Mivomex", "TRIPclient");
          ErrorLog.AddInfo(@"Deleted 64-bit registry key HKLM\SOFTWARE\Mivomex\TRIPclient");
        }
        catch (Exception ex)
        {
          ErrorLog.AddWarning(@"Unable to delete 64-bit registry key SOFTWARE\Mivomex\TRIPclient", ex);
        }
      }

      else
      {
        // 32-bit installation
        try
        {
          // DeleteSubKey throws when the key is missing, and that is caught below as a warning.
          Registry.LocalMachine.DeleteSubKey(@"SOFTWARE\Mivomex\TRIPclient");
          ErrorLog.AddInfo(@"Deleted registry key HKLM\SOFTWARE\Mivomex\TRIPclient");
        }
        catch (Exception ex)
        {
          ErrorLog.AddWarning(@"Unable to delete registry key SOFTWARE\Mivomex\TRIPclient", ex);
        }
      }


      // Get rid of possible empty HKLM\SOFTWARE\TelraNo and HKLM\SOFTWARE\Bramezo registry
      // keys -- does not matter, we'll just ignore possible exceptions
      try
      {
        // A null result means either the key is missing or it has no sub-keys; in both cases the
        // delete is tried and a missing key counts as success.
        string[] regvalues = Win32Registry.GetRegSubKeys32(Win32RegHive.LocalMachine, @"SOFTWARE\TelraNo");
        if ( (regvalues == null) || (regvalues.Length == 0) )
        {
          Win32Registry.DelRegKey32(Win32RegHive.LocalMachine, @"SOFTWARE", "TelraNo");
          ErrorLog.AddInfo(@"Deleted 32-bit registry key HKLM\SOFTWARE\TelraNo");
        }
        
        // Bramezo is checked only if the TelraNo check did not throw, because both share one try
        // block.
        regvalues = Win32Registry.GetRegSubKeys32(Win32RegHive.LocalMachine, @"SOFTWARE\Bramezo");
        if ( (regvalues == null) || (regvalues.Length == 0) )
        {
          Win32Registry.DelRegKey32(Win32RegHive.LocalMachine, @"SOFTWARE", "Bramezo");
          ErrorLog.AddInfo(@"Deleted 32-bit registry key HKLM\SOFTWARE\Bramezo");
        }
      }
      catch (Exception)
      {
      }

      
      // Additionally do the same for 64-bit, if necessary
      if (Win32OSInfo.Is64BitOperatingSystem())
      {
        // 64bit section
        try
        {
          // The 64-bit keys get separate try blocks, so a failure on one key does not skip the
          // other.
          string[] regvalues = Win32Registry.GetRegSubKeys64(Win32RegHive.LocalMachine, @"SOFTWARE\TelraNo");
          if ( (regvalues == null) || (regvalues.Length == 0) )
          {
            Win32Registry.DelRegKey64(Win32RegHive.LocalMachine, @"SOFTWARE", "TelraNo");
            ErrorLog.AddInfo(@"Deleted 64-bit registry key HKLM\SOFTWARE\TelraNo");
          }
        }
        catch (Exception)
        {
        }

        try
        {
          string[] regvalues = Win32Registry.GetRegSubKeys64(Win32RegHive.LocalMachine, @"SOFTWARE\Bramezo");
          if ( (regvalues == null) || (regvalues.Length == 0) )
          {
            Win32Registry.DelRegKey64(Win32RegHive.LocalMachine, @"SOFTWARE", "Bramezo");
            ErrorLog.AddInfo(@"Deleted 64-bit registry key HKLM\SOFTWARE\Bramezo");
          }
        }
        catch (Exception)
        {
        }
      }


      // The path must match the text passed to Insert during install, which is installdir + "bin".
      Path.SystemPath.Remove(installdir+"bin");           // Remove the installed folder from the installation path
      // A failed save is only a warning, so uninstall is not interrupted by the PATH step.
      if (Path.SystemPath.SaveNoFail() == false)
      {
        ErrorLog.AddWarning("Unable to remove the TRIPclient 'bin' directory from the PATH.");
      }


      // If installation was completed
      ErrorLog.AddInfo("UNINSTALL COMPLETE");

      // Logging...
      if (ErrorLog.HasWarningsOrErrors)
      {
        // A log file is written only when there are warnings or errors; its name carries a
        // timestamp, e.g. uninstall_20240131-142501.log.
        ErrorLog.WriteFile(String.Format("{0}uninstall_{1}.log", installdir, DateTime.Now.ToString("yyyyMMdd-HHmmss")));
        // Unattended runs get only the log file; no dialog is shown that would block them.
        if (isunattended == false)
        {
          ErrorLog.Show(true);
        }
      }
    }

    #endregion


    #region ===   Install   ===

    /// <summary>
    /// Checks if it is safe to start installation
    /// </summary>
    protected override void OnBeforeInstall(IDictionary savedState)
    {
      // Even passive installations require administrator privileges in Windows 8+
      if (IsAdministrator() == false)
      {
        // Thrown before base.OnBeforeInstall, so no installer work starts when the process is not
        // elevated.
        throw new System.Configuration.Install.InstallException("Installation of TRIPclient requires administrator privileges."); // % install: /qn
      }

      LoadParameters(true);                               // Load various parameters

      // If TRIPclient 2.x is already installed we'll refrain continuing the installation ...
      if (MsiHelper.IsTripClientInstalled)
      {
        // Also show the message...
        if (isunattended)
        {
          // isunattended was set by LoadParameters above, so an unattended run fails instead of
          // showing a box.
          throw new System.Configuration.Install.InstallException("Another version of TRIPclient is installed. Please uninstall it before proceeding."); // % install: /qn
        }
        else
        {
          string logmessage = "Another version of TRIPclient is installed.\r\nPlease uninstall it before proceeding.";
          // OK continues despite the other version; Cancel aborts the installation.
          if (DialogResult.OK != TopMessageBox.Show(logmessage, "Uninstallation Required", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1))
          {
            throw new System.Configuration.Install.InstallException("Installation aborted as per user request.");
          }
        }
      }


      // Reached only if the process is elevated and no other version stopped the installation.
      base.OnBeforeInstall(savedState);
    }

    /// <summary>
    /// Called by installer to to perform installation actions
    /// If installation fails for some reason it does NOT call Rollback automatically...
    /// </summary> 
    /// <param name="stateSaver">Installer saves installation information here</param>
    public override void Install(IDictionary stateSaver)
    {
      // Logged before the checks so that a refused attempt still appears in the log.
      ErrorLog.AddInfo("Starting installation actions");

      // Even passive installations require administrator privileges in Windows 8+
      if (IsAdministrator() == false)
      {
        // Thrown outside the try block, so this failure skips the log file and error dialog below.
        throw new System.Configuration.Install.InstallException("Installation of TRIPclient requires administrator privileges.");
      }


      // Processes the installation; any exceptions received must be caught and
      // reported as errors to MSI.  Failure to report an error to MSI will cause
      // setup to exit abruptly without reporting what happened, and it will not
      // call Rollback.  Reporting failure via an InstallException results in a
      // proper rollback.
      try
      {
        // Load various parameters
        // We need these, for example to know if existing installation should be removed
        LoadParameters(true);

        // Install actions of the base class and children run before the registry, PATH and
        // services changes that follow.
        base.Install(stateSaver);                         // MSIServer will call Commit (or Rollback) later


        // Use 64-bit registry if installing in native 64-bit OS
        if (Win32OSInfo.Is64BitOperatingSystem())
        {
          ErrorLog.AddInfo("Modifying 32 and 64-bit sections of registry");

          // Write to both 32 and 64-bit sections
          Win32Registry.SetRegKey32(Win32RegHive.LocalMachine, @"SOFTWARE\Mivomex\TRIPclient", true, "RELEASECODE", VerInfo.RELEASECODE);
          // The 64-bit view is written too; Uninstall deletes from both views on 64-bit systems.
          Win32Registry.SetRegKey64(Win32RegHive.LocalMachine, @"SOFTWARE\Mivomex\TRIPclient", true, "RELEASECODE", VerInfo.RELEASECODE);
        }

        // 32-bit environment
        else
        {
          ErrorLog.AddInfo("Modifying sections of registry (32-bit only)");

          // One section
          RegistryKey rkMivomex = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Mivomex\TRIPclient");
          // Stored as a DWord, so RELEASECODE has to convert to a 32-bit number.
          rkMivomex.SetValue("RELEASECODE",  VerInfo.RELEASECODE,  RegistryValueKind.DWord);
          // Closed explicitly; an exception thrown by SetValue leaves it for the garbage
          // collector.
          rkMivomex.Close();
        }


        // Uninstall removes this same string, so both places must build it the same way.
        Path.SystemPath.Insert(installdir + "bin");       // Install folder must be inserted to the installation path
        // Unlike SaveNoFail in Uninstall, a failure here throws and causes rollback.
        Path.SystemPath.Save();                           // Save the modified path to the registry


        // Append application package service names and ports
        ServicesFile.Add("pctdbs", 23457, "tcp", "TRIP client access");


        // If installation was completed
        ErrorLog.AddInfo("INSTALLATION COMPLETED");

        // Logging...
        if (ErrorLog.HasWarningsOrErrors)
        {
          // As in Uninstall, a log file is written only when warnings or errors were recorded.
          ErrorLog.WriteFile(String.Format("{0}install_{1}.log", installdir, DateTime.Now.ToString("yyyyMMdd-HHmmss")));
          if (isunattended == false)
          {
            ErrorLog.Show(true);
          }
        }
      }


      // Installation was not successful
      catch (Exception ex)
      {
        // installdir may still be null if LoadParameters failed, and then the log is written under
        // a relative path.
        ErrorLog.AddFatal("INSTALLATION FAILED", ex);
        // On failure the log is always written, even if no other warnings were recorded.
        ErrorLog.WriteFile(String.Format("{0}install_{1}.log", installdir, DateTime.Now.ToString("yyyyMMdd-HHmmss")));
        if (isunattended == false)
        {
          // Pops up an error message;
          // After the user acknowledges the message box, the program continues, causing the rollback exception
          ErrorLog.Show(false);
        }
        // We need to throw an installer exception to force the MSI engine perform the rollback
        if (ex is System.Configuration.Install.InstallException)
        {
          // Rethrowing with "throw ex" restarts the stack trace at this line.
          throw ex;
        }
        else
        {
          // Other exceptions are wrapped in an InstallException so the installer performs a
          // rollback; the original is kept as the inner exception.
          throw new System.Configuration.Install.InstallException(ex.Message, ex);
        }
      }
    }

    #endregion


    #region ===   Generated Functions   ===

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      // Only managed components are released, and only when disposing is true.
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }


    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      this.components = new System.ComponentModel.Container();
    }

    #endregion

  }
}
