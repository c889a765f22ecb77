/*
 * Pairs a document file's path with its fetched DMS document while that file stays open elsewhere.
 */
using System;

using Telmevio.Docuware;

namespace Telmevio.ArchiveXplorer.WatchDog
{
  public class LockedFileInfo
  {
    public string FullPath { get; set;}
    public DateTime LastLockedDate { get; set; }
    public Document Document { get; set; }
    public bool IsTerminated { get; set; }
  }
}
