// Stand-in for ELMAH's XmlFileErrorLog and Error: writes one XML file per logged error into a folder.
using System;
using System.IO;
using System.Xml;

namespace Elmah
{
    /// <summary>An error taken from an exception: its type, message, full detail and time.</summary>
    public class Error
    {
        public Error(Exception e)
        {
            if (e == null) throw new ArgumentNullException("e");
            Type = e.GetType().FullName;
            Message = e.Message;
            Detail = e.ToString();
            Time = DateTime.Now;
        }

        public string Type { get; set; }
        public string Message { get; set; }
        public string Detail { get; set; }
        public DateTime Time { get; set; }
    }

    /// <summary>Keeps each error as its own XML file in the folder given, creating the folder.</summary>
    public class XmlFileErrorLog
    {
        public XmlFileErrorLog(string logPath)
        {
            if (string.IsNullOrEmpty(logPath)) throw new ArgumentNullException("logPath");
            // Windows paths from the callers: backslashes are folder separators.
            LogPath = logPath.Replace('\\', Path.DirectorySeparatorChar);
        }

        public string LogPath { get; private set; }

        /// <summary>Writes the error and returns its id (part of the file name).</summary>
        public string Log(Error error)
        {
            if (error == null) throw new ArgumentNullException("error");
            Directory.CreateDirectory(LogPath);
            string id = Guid.NewGuid().ToString();
            string file = Path.Combine(LogPath, string.Format("error-{0:yyyy-MM-ddHHmmssZ}-{1}.xml", error.Time.ToUniversalTime(), id));
            using (XmlWriter w = XmlWriter.Create(file, new XmlWriterSettings { Indent = true }))
            {
                w.WriteStartElement("error");
                w.WriteAttributeString("errorId", id);
                w.WriteAttributeString("type", error.Type);
                w.WriteAttributeString("message", error.Message);
                w.WriteAttributeString("time", XmlConvert.ToString(error.Time, XmlDateTimeSerializationMode.RoundtripKind));
                w.WriteElementString("detail", error.Detail);
                w.WriteEndElement();
            }
            return id;
        }
    }
}
