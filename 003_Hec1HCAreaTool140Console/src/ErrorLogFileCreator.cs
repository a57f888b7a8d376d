/*
 * Keeps an error log beside the HEC-1 input file. logFileName derives the log path,
 * createBlankErrorLogFile overwrites the file with a timestamp header, and errorLogFileWriter
 * appends one bracketed message per call. Both public methods derive the path from the name they
 * are given, so they need the same input path to reach one file.
 */
using System;
using System.IO;
using System.Reflection;

namespace Hec1HCAreaTool140Console
{

    class ErrorLogFileCreator
    {
        string myFileDirectory;
        string myFileBasename;

        private string logFileName(string name)
        {
            // A bare file name has no directory, so the log goes to the running executable's
            // folder.
            if (Path.GetDirectoryName(name) == "")
            {
                myFileDirectory = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location);
            }
            else
            {
                myFileDirectory = Path.GetDirectoryName(name);
            }

            myFileBasename = Path.GetFileNameWithoutExtension(name);

            // For example, "C:\runs\model.dat" gives "C:\runs\model-ErrorLog.txt".
            string myFileName = myFileDirectory + @"\" + myFileBasename + "-ErrorLog.txt";

            return myFileName;
        }

        /// <summary>
        /// Create the new log file to write the process info
        /// </summary>
        /// <param name="name"></param>
        public void createBlankErrorLogFile(string name)
        {

            string LogFileName = logFileName(name);
            string TimeStamp = DateTime.Now.ToLongTimeString() + ", " + DateTime.Now.ToLongDateString();

            // Passing false overwrites any log left by an earlier run.
            StreamWriter sw = new StreamWriter(LogFileName, false);
            sw.WriteLine("This error log file was generated on " + TimeStamp + "\r\n");
            sw.Close();
            sw = null;
        }



        public void errorLogFileWriter(string name, string errorMsg)
        {

            string LogFileName = logFileName(name);

            // Passing true appends, and creates the file if it does not exist yet.
            StreamWriter sw = new StreamWriter(LogFileName, true);
            sw.WriteLine("\n[" + errorMsg + "]");
            sw.Close();
            sw = null;

        }

    }
}
