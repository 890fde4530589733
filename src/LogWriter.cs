/*
 * Appends timestamped, category-tagged messages to one log file, with a per-instance write lock so
 * concurrent callers of the same LogWriter write one at a time. Info, Warning and Error also
 * forward to Trace, while Debug writes only to the file. Before each append, a file larger than
 * MaxFileSize bytes is renamed to a ".old" backup. The directory is D:\home\LogFiles if it exists,
 * otherwise the temp path.
 */
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Threading;

public class LogWriter
{
    public string FileName { get; set; }

    public string FilePath { get; set; }

    public bool Verbose { get; set; }

    public int MaxFileSize = 20000000;

    private ReaderWriterLockSlim _lockSlim = new ReaderWriterLockSlim();


    public LogWriter()
    {
        Verbose = false;
        FileName = System.Reflection.Assembly.GetEntryAssembly()?.ManifestModule?.Name ?? (System.Environment.MachineName + ".xxx");
        // Drops the last four characters as the extension and appends the upper-cased machine
        // name, so "App.exe" on "web1" becomes "App_WEB1.log".
        FileName = FileName.Substring(0, FileName.Length - 4) + "_" + System.Environment.MachineName.ToUpper() + ".log";

        FilePath = Directory.Exists("D:\\home\\LogFiles\\") ? "D:\\home\\LogFiles\\" : System.IO.Path.GetTempPath();

        int index = FilePath.LastIndexOf('\\');
        // Removes the trailing backslash, so "D:\home\LogFiles\" becomes "D:\home\LogFiles" and
        // the later "\\" join doesn't double it.
        FilePath = (index > -1) ? FilePath.Substring(0, index) : FilePath;
    }


    public LogWriter(string _FileName)
    {
        Verbose = false;
        FileName = _FileName;

        FilePath = Directory.Exists("D:\\home\\LogFiles\\") ? "D:\\home\\LogFiles\\" : System.IO.Path.GetTempPath();

        int index = FilePath.LastIndexOf('\\');
        FilePath = (index > -1) ? FilePath.Substring(0, index) : FilePath;
    }


    public void Info(string Message)
    {
        WriteToFile(Message, "Information");
        Trace.TraceInformation(Message);
    }


    public void Warning(string Message)
    {
        WriteToFile(Message, "Warning");
        Trace.TraceWarning(Message);
    }


    public void Error(string Message)
    {
        WriteToFile(Message, "Error");
        Trace.TraceError(Message);
    }


    public void Debug(string Message)
    {
        WriteToFile(Message, "Debug");
    }


    private void WriteToFile(string Message, string Category)
    {
        // The 23-character timestamp padded to 24, plus the category padded to 13, starts the
        // message at column 37.
        string logEntry = System.DateTime.Now.ToString("yyyy.MM.dd-HH:mm:ss:fff").PadRight(24);
        logEntry += Category.PadRight(13);
        logEntry += Message;
        string indent = "";

        // Holding the lock across both rollover and append keeps another writer on this instance
        // from appending between the size check and the rename.
        _lockSlim.EnterWriteLock();
        try
        {
            // Rollover swallows all errors, including a missing file on first write; only one
            // ".old" backup is ever kept.
            FileInfo fi = new FileInfo(FilePath + "\\" + FileName);
            if (fi.Length > MaxFileSize)
            {
                if (File.Exists(FilePath + "\\" + FileName + ".old"))
                {
                    File.Delete(FilePath + "\\" + FileName + ".old");
                }
                File.Move(FilePath + "\\" + FileName, FilePath + "\\" + FileName + ".old");
            }
        }
        catch { }

        try
        {
            using (StreamWriter sw = new StreamWriter(FilePath + "\\" + FileName, true))
            {
                foreach (string line in logEntry.Split('\n'))
                {
                    sw.WriteLine(indent + line);
                    // The 37 spaces line up continuation lines under the message column.
                    indent = "".PadRight(37);
                }

                if (Verbose)
                {
                    // 46 spaces equal the 9-character "Verbose: " prefix plus the 37-column
                    // header, keeping console continuation lines aligned.
                    logEntry = logEntry.Replace("\n", "\n".PadRight(47));
                    System.Console.WriteLine("Verbose: " + logEntry);
                }
            }
        }
        catch (System.Exception) { }
        finally
        {
            _lockSlim.ExitWriteLock();
        }
    }
}
