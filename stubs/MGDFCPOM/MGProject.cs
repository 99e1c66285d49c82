// Stand-in for MGProjects and MGProject of the FCP XML object model MGDFCPOM: the project
// elements of an xmeml document, with the sequences and bins in their children.
using System.Collections.Generic;
using System.Xml;

namespace MGDFCPOM
{
    public class MGProjects
    {
        private readonly MGXmeml m_Xmeml;
        private readonly List<XmlElement> m_Elements;

        internal MGProjects(MGXmeml xmeml, List<XmlElement> elements)
        {
            m_Xmeml = xmeml;
            m_Elements = elements;
        }

        public int Size()
        {
            return m_Elements.Count;
        }

        public MGProject Project(int i)
        {
            return new MGProject(m_Xmeml, m_Elements[i]);
        }
    }

    /// <summary>A project holds sequences and bins in its children as a bin does, and has a name.</summary>
    public class MGProject : MGBin
    {
        internal MGProject(MGXmeml xmeml, XmlElement element) : base(xmeml, element) { }

        public string Name()
        {
            return MGXmeml.Text(m_Element, "name") ?? "";
        }
    }
}
