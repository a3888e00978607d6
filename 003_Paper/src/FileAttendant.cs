/*
 * Keeps the working directory and the per-chapter file names, and saves or loads rich text for WPF
 * controls. A chapter number becomes a zero-padded four-digit prefix joined to three base names.
 * FlowDocSave and FlowDocLoad write or read a TextRange, or the whole document of a RichTextBox,
 * in the XamlPackage format.
 */
using Paper.Basics;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace Paper
{
    public class FileAttendant
    {
        #region Constants

        public const string BinderName = "binder";

        /// <summary>通達保管書</summary>
        private const string BaseNameMemorandum = "memo.xml";

        /// <summary>報告保管書</summary>
        private const string BaseNameNote = "note.xml";

        /// <summary>門口通知文</summary>
        private const string BaseNameMessage = "msg.xaml";

        /// <summary>
        /// Yields "????note.xml": the four single-character wildcards stand for any four-character
        /// prefix, so a directory search finds the note file of every chapter.
        /// </summary>
        public static readonly string ChapterSearchPattern = string.Concat(new string('?', Information.ChapterNoDigits), BaseNameNote);
        #endregion

        #region Methods

        /// <summary>
        /// Changes the process's current directory, so relative file names such as those from
        /// GetFileNames resolve inside this folder afterwards.
        /// </summary>
        public static void PrepareDirectory(string path)
        {
            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
            }
            Directory.SetCurrentDirectory(path);
        }

        public static string[] GetFileNames(int chapterNo)
        {
            // Accepts 0 to 999; for example 7 gives "0007memo.xml", "0007note.xml" and
            // "0007msg.xaml", in that fixed order.
            if (chapterNo < 0 || chapterNo >= Information.MaxChapter)
                throw new ArgumentOutOfRangeException(nameof(chapterNo));
            var prefix = chapterNo.ToString("D4");
            return [
                prefix + BaseNameMemorandum,
                prefix + BaseNameNote,
                prefix + BaseNameMessage];
        }
        #endregion

        #region Flow Document Save/Load

        #region Data formatting

        /// <summary>
        /// Flow Documentの保存及び読込の方式に対する行。
        /// <para>**.xamlファイルの文法（を内包するフローパック形式）</para>
        /// </summary>
        private static readonly string UsingDataFormat = DataFormats.XamlPackage;
        #endregion

        public static void FlowDocSave(string path, TextRange target)
        {
            // FileMode.Create replaces any existing file, so the saved range fully overwrites
            // earlier content.
            using var fileStream = new FileStream(path, FileMode.Create);
            target.Save(fileStream, FileAttendant.UsingDataFormat);
        }

        public static void FlowDocSave(string path, RichTextBox target)
        {
            // The range spans the whole document, from ContentStart to ContentEnd, so all of its
            // content is saved.
            var t = new TextRange(target.Document.ContentStart, target.Document.ContentEnd);
            FlowDocSave(path, t);
        }

        public static void FlowDocLoad(string path, TextRange target)
        {
            // A missing file is not an error: the method returns and leaves the target's content
            // unchanged.
            if (!File.Exists(path)) return;
            using var fileStream = new FileStream(path, FileMode.Open);
            target.Load(fileStream, FileAttendant.UsingDataFormat);
        }

        public static void FlowDocLoad(string path, RichTextBox target)
        {
            // Loading into a range that covers the whole document replaces everything the box
            // currently shows.
            var t = new TextRange(target.Document.ContentStart, target.Document.ContentEnd);
            FlowDocLoad(path, t);
        }
        #endregion
    }
}
