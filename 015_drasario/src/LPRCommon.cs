/*
 * Picks an engine index from files under basepath. It returns 0 only when the library, license
 * data and version data all exist and the library's product major version is at least 5; otherwise
 * it returns 1.
 */
using System;
using System.IO;
using System.Diagnostics;

namespace drasario
{
public static class LPRCommon
{
  private const string QUERCUSLIBPATH = @"Bin\SmartLPR.dll";
  private const string QEURCUSLICENSEPATH = @"Data\License\license.dat";
  private const string QUERCUSVERSIONPATH = @"Data\License\version.dat";

  public static int GetEngine(string basepath)
  {
    if (!File.Exists(basepath + QUERCUSLIBPATH)) return 1;
    if (!File.Exists(basepath + QEURCUSLICENSEPATH)) return 1;
    if (!File.Exists(basepath + QUERCUSVERSIONPATH)) return 1;
    FileVersionInfo version;
    // An unreadable version resource also falls back to 1.
    try { version = FileVersionInfo.GetVersionInfo(basepath + QUERCUSLIBPATH); }
    catch (Exception) { return 1; }
    if (version.ProductMajorPart < 5) return 1;
    return 0;
  }
}
}
