using System.IO;
using System.Text;

namespace DorkCleaner
{
	public class Writer
	{
		private static readonly object locker = new object();

		public string FilePath { get; set; }
		public void AppendToFile(string textToAppend)
		{
			// The lock is static, so appends from every Writer instance and every parallel check
			// are serialized, and lines never interleave in the file.
			lock (locker)
			{
				using (FileStream stream = new FileStream(FilePath, FileMode.Append, FileAccess.Write, FileShare.Read))
				using (StreamWriter writer = new StreamWriter(stream, Encoding.Unicode))
				{
					writer.WriteLine(textToAppend);
				}
			}
		}
	}



}
