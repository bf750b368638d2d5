/*
 * Plain data holders for a batch file: its path with the parsed lines, each line's raw text and
 * argument tokens, and counters for processing outcomes. None of these classes has logic, so
 * callers fill them and advance the counters.
 */
using System.Collections.Generic;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Operation
{
    public class BatchFileStatistics
    {
        /// <summary>
        /// Total is fixed at construction, while the line number and outcome counters start at zero
        /// and are raised by the caller.
        /// </summary>
        public int Total { get; private set; }

        public int LineNumber { get; set; }
        public int Success { get; set; }
        public int AlreadyExists { get; set; }
        public int FailedWarning { get; set; }
        public int FailedError{ get; set; }

        public BatchFileStatistics(int total)
        {
            Total = total;
            LineNumber = 0;
            Success = 0;
            AlreadyExists = 0;
            FailedWarning = 0;
            FailedError = 0;
        }
    }


    public class BatchFile
    {
        public string FilePath { get; private set; }
        public List<BatchFileLine> Lines { get; private set; }

        public BatchFile(string filePath, List<BatchFileLine> lines)
        {
            FilePath = filePath;
            Lines = lines;
        }
    }


    public class BatchFileLine
    {
        /// <summary>
        /// RawLine keeps the text exactly as read, and Args holds the tokens taken from it.
        /// </summary>
        public string RawLine { get; private set; }
        public string[] Args { get; private set; }


        public BatchFileLine(string rawLine, string [] args)
        {
            RawLine = rawLine;
            Args = args;
        }
    }
}
