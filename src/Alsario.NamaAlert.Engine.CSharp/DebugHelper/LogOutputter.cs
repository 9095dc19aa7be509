/*
 * Writes debug events as nested XML elements to log.xml and echoes text to the console through
 * ConsoleControl. The static constructor opens the writer and the Logging root element the first
 * time the class is used. Every public method carries Conditional("LOGGING"), so callers built
 * without that symbol compile their calls away. PushElement and PopElement must be paired; the
 * WriteElement overloads pair them themselves, and Close ends the element left open. All members
 * share one writer and one lock, and because Monitor locks are re-entrant the nested calls inside
 * WriteElement do not block.
 */
using System;
using System.Xml;
using System.Diagnostics;

namespace Alsario.NamaAlert.Engine.DebugHelper {
    /// <summary>
    /// DebuggerStepThrough makes the debugger step over these methods instead of into them.
    /// </summary>
    [DebuggerStepThrough]
    static class LogOutputter {

        static LogOutputter() {
            SyncRoot_ = new object();
            lock(SyncRoot_) {
                var Settings = new System.Xml.XmlWriterSettings();
                Settings.Indent = true;
                // Indent puts each element on its own indented line; XmlWriter.Create with a file
                // name replaces any existing log.xml.
                wtr = System.Xml.XmlWriter.Create("log.xml", Settings);
                wtr.WriteStartElement("Logging");
                // The root element stays open until Close, so the file is not well-formed XML
                // before then.
                wtr.WriteAttributeString("LoggingStart", DateTime.Now.ToString());
            }
        }

        [Conditional("LOGGING")]
        public static void PushElement(LogMode mode) {
            lock(SyncRoot_) {
                wtr.WriteStartElement(mode.ToString());
                wtr.WriteAttributeString("Time", DateTime.Now.ToString());
                // Flushing after each write puts the text into log.xml at once, so the log keeps
                // what was written even if Close is never reached.
                wtr.Flush();
            }
        }

        [Conditional("LOGGING")]
        public static void PopElement() {
            lock(SyncRoot_) {
                wtr.WriteEndElement();
                wtr.Flush();
            }
        }

        [Conditional("LOGGING")]
        public static void WriteChildElement(string name, string value) {
            lock(SyncRoot_) {
                wtr.WriteStartElement(name);
                // A null value is written as the text NULL rather than as an empty element.
                wtr.WriteString(value == null ? "NULL" : value);
                wtr.WriteEndElement();
                wtr.Flush();
            }
        }

        [Conditional("LOGGING")]
        public static void WriteChildElement(string name, string format, params object[] args) {
            lock(SyncRoot_) {
                // The arguments are formatted before the lock-protected write, so a
                // FormatException from a bad format string leaves no partial element behind.
                WriteChildElement(name, string.Format(format, args));
            }
        }

        [Conditional("LOGGING")]
        public static void WriteElement(LogMode mode, Exception exception) {
            lock(SyncRoot_) {
                PushElement(mode);
                // Each exception becomes one element named after the mode with three children; an
                // exception that was never thrown has a null StackTrace, which appears as NULL.
                WriteChildElement("ExceptionType", exception.GetType().Name);
                WriteChildElement("ExceptionMessage", exception.Message);
                WriteChildElement("ExceptionStackTrace", exception.StackTrace);
                PopElement();
            }
        }

        [Conditional("LOGGING")]
        public static void WriteElement(LogMode mode, string Description) {
            lock(SyncRoot_) {
                PushElement(mode);
                WriteChildElement("Description", Description);
                PopElement();
            }
        }

        [Conditional("LOGGING")]
        public static void WriteElement(LogMode mode, string descriptionFormat, params object[] args) {
            lock(SyncRoot_) {
                WriteElement(mode, string.Format(descriptionFormat, args));
            }
        }

        [Conditional("LOGGING")]
        public static void Close() {
            lock(SyncRoot_) {
                // WriteEndElement closes the innermost open element, which is the Logging root
                // only when every PushElement has been popped.
                wtr.WriteEndElement();
                wtr.Close();
            }
        }

        [Conditional("LOGGING")]
        public static void OutputConsole(string value) {
            lock(SyncRoot_) {
                // Console output is taken under the same lock as the file writes, so it is
                // serialised with them.
                ConsoleControl.WriteLine(value == null ? "NULL" : value);
            }
        }

        [Conditional("LOGGING")]
        public static void OutputConsole() {
            lock(SyncRoot_) {
                ConsoleControl.WriteLine();
            }
        }

        [Conditional("LOGGING")]
        public static void OutputConsole(string format, params object[] args) {
            lock(SyncRoot_) {
                ConsoleControl.WriteLine(format, args);
            }
        }

        private static System.Xml.XmlWriter wtr;

        private readonly static object SyncRoot_;
    }
}
