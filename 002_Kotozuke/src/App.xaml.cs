/*
 * Provides the application-wide binder file path.
 */
using Paper;
using System.IO;
using System.Windows;

namespace Kotozuke;

public partial class App : Application
{
    /// <summary>
    /// Recomputed on each read from the directory and BinderName.
    /// </summary>
    public static string BinderPath => Path.Combine(SELVEDEX.My.Application.Info.DirectoryPath, FileAttendant.BinderName);
}
