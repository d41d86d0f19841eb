/*
 * Reports which generation of the native plate-reading library is installed under a base
 * directory, using only file checks and the library's file version. It returns -1 when the
 * directory, the library or the license file is missing, or when the version cannot be read. It
 * returns 0 when a version file is present, 2 when the library's product major version is 5 or
 * more, and 1 otherwise. The base path is joined to the relative paths by plain concatenation, so
 * it must end with a directory separator.
 */
using System;
using System.IO;
using System.Diagnostics;

namespace drasario
{
  public static class cLPRCommon
  {
    // Constants:
    //-----------
    private const string LPRLIBPATH     = @"Bin\SmartLPR.dll";
    /// <summary>
    /// The license file must exist for any non-negative result, even though its content is never
    /// read here.
    /// </summary>
    private const string LPRLICENSEPATH = @"Data\License\license.dat";
    private const string LPRVERSIONPATH = @"Data\License\version.dat";

    public static int GetMainVersion(string basepath)
    {
      // Check paths:
      if (!Directory.Exists(basepath)) return (-1);
      if (!File.Exists(basepath + LPRLIBPATH)) return (-1);
      if (!File.Exists(basepath + LPRLICENSEPATH)) return (-1);

      // Version 5.0:
      if (File.Exists(basepath + LPRVERSIONPATH)) return (0);

      // Version 3.0 and 4.0:
      FileVersionInfo versioninfo;
      try
      {
        // Version information is read only when no version file exists, so the version file takes
        // priority over the library's own version.
        versioninfo = FileVersionInfo.GetVersionInfo(basepath + LPRLIBPATH);
      }
      catch (Exception)
      {
        return (-1);
      }

      // For example, a product version of 4.2 returns 1 and 5.0 returns 2.
      if (versioninfo.ProductMajorPart >= 5) return (2);
      else                                   return (1);
    }
  }
}
