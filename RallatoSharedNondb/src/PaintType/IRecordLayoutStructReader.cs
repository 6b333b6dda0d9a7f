/*
 * Declares a reader that opens a source, returns bitmaps by offset and size, reports the end of
 * data, and closes and cleans up.
 */
namespace Rallato.Shared.Nondb.PaintType
{
    public interface IRecordLayoutStructReader
    {
        void Close();
        System.Drawing.Bitmap Data { get; }
        bool EOF { get; }
        void Open();
        /// <summary>
        /// file is passed by ref, so an implementation may replace the caller's string.
        /// </summary>
        System.Drawing.Bitmap Read(int offset, int ssize, ref string file);
        void CleanUp();
    }
}
