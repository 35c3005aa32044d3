using log4net;

namespace PBU
{
    /// <summary>What the parts of the tool share: the log and whether the properties dialog was confirmed.</summary>
    internal static class Tool_Commons
    {
        public static cLogging g_Logging = new cLogging();

        /// <summary>True when the properties dialog ran and the user confirmed it.</summary>
        public static bool DoDialog;
    }

    /// <summary>Writes indented log lines through log4net: level 0 and 1 as info, higher levels as debug detail.</summary>
    internal class cLogging
    {
        private static readonly ILog Logger = LogManager.GetLogger(typeof(cLogging));
        private int _indent;

        /// <summary>The module named in lines written without one.</summary>
        public string LoggingModule = "";

        public void IndentLog() => _indent++;

        public void UnindentLog() => _indent = System.Math.Max(0, _indent - 1);

        public void WriteLog(int level, string text) => WriteLog(LoggingModule, level, text);

        public void WriteLog(string module, int level, string text) => WriteLog(module, level, 0, text);

        /// <summary>A non-zero number is written before the text as a message number.</summary>
        public void WriteLog(string module, int level, int number, string text)
        {
            string line = module + " " + new string(' ', 2 * _indent) + (number != 0 ? "[" + number + "] " : "") + text;
            if (level <= 1) Logger.Info(line);
            else Logger.Debug(line);
        }
    }
}
