// Stand-in for MGXmeml of the FCP XML object model MGDFCPOM: an xmeml document read and written
// with System.Xml, the shared log and the licence check. Sync goes through stubs/hydra.
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace MGDFCPOM
{
    public class MGXmeml
    {
        private static readonly string s_LogPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "PluralEyesEdius.log");

        // The stand-in never grants a licence: it answers expired. Only a test's own call to
        // SetLicenseAnswerForTests gives another answer.
        private static int s_nLicenseAnswer = -2;
        private static string s_sLicenseMessage = "PluralEyes is running in trial mode.\r\nThe trial period has expired.";

        private readonly XmlDocument m_Document;
        private volatile bool m_bCancel = false;
        private string m_sWorkFolder = null;

        static MGXmeml()
        {
            NativeMethods.InitLogging(NativeMethods.ToNulTerminated(s_LogPath));
        }

        private MGXmeml(XmlDocument document)
        {
            m_Document = document;
        }

        public static MGXmeml Read(string path)
        {
            XmlDocument document = new XmlDocument();
            document.XmlResolver = null;
            document.PreserveWhitespace = true;
            document.Load(path);
            LogMessage("MGDFCPOM: read " + path + "\n");
            return new MGXmeml(document);
        }

        public MGProjects Projects()
        {
            return new MGProjects(this, Children(m_Document.DocumentElement, "project", false));
        }

        public void Write(string path)
        {
            m_Document.Save(path);
            LogMessage("MGDFCPOM: wrote " + path + "\n");
        }

        /// <summary>
        /// Deletes the work folder that the last sync handed to the engine.
        /// </summary>
        public void CleanDelete()
        {
            if (m_sWorkFolder != null && Directory.Exists(m_sWorkFolder))
            {
                Directory.Delete(m_sWorkFolder, true);
            }
            m_sWorkFolder = null;
        }

        /// <summary>
        /// True asks the running sync to stop at the engine's next progress call; false clears
        /// the request before a new sync.
        /// </summary>
        public void HydraCancel(bool bCancel)
        {
            m_bCancel = bCancel;
        }

        public static void LogMessage(string text)
        {
            NativeMethods.LogString(NativeMethods.ToNulTerminated(text));
        }

        /// <summary>
        /// 0 licensed, -1 trial running, -2 expired; the message tells the user which.
        /// </summary>
        public static int CheckLicenseKey(out string message)
        {
            message = s_sLicenseMessage;
            return s_nLicenseAnswer;
        }

        /// <summary>
        /// For tests only: the answer CheckLicenseKey gives from now on.
        /// </summary>
        public static void SetLicenseAnswerForTests(int answer, string message)
        {
            s_nLicenseAnswer = answer;
            s_sLicenseMessage = message;
        }

        internal bool Cancelled
        {
            get { return m_bCancel; }
        }

        internal static string LogPath
        {
            get { return s_LogPath; }
        }

        /// <summary>
        /// A new empty folder for the engine, deleted by CleanDelete.
        /// </summary>
        internal string NewWorkFolder()
        {
            CleanDelete();
            m_sWorkFolder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "pluraleyes_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(m_sWorkFolder);
            return m_sWorkFolder;
        }

        /// <summary>
        /// The child elements with the given name, of the owner itself or of its children element
        /// (where projects and bins keep their sequences and bins).
        /// </summary>
        internal static List<XmlElement> Children(XmlElement owner, string name, bool inChildren)
        {
            List<XmlElement> elements = new List<XmlElement>();
            XmlElement parent = inChildren ? owner["children"] : owner;
            if (parent != null)
            {
                foreach (XmlNode node in parent.ChildNodes)
                {
                    if (node is XmlElement && node.Name == name)
                    {
                        elements.Add((XmlElement)node);
                    }
                }
            }
            return elements;
        }

        /// <summary>
        /// The text of the named child element, or null.
        /// </summary>
        internal static string Text(XmlElement owner, string name)
        {
            XmlElement element = owner[name];
            return element == null ? null : element.InnerText.Trim();
        }
    }
}
