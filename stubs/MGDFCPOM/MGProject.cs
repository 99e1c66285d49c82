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

    public class MGProject
    {
        private readonly MGXmeml m_Xmeml;
        private readonly XmlElement m_Element;

        internal MGProject(MGXmeml xmeml, XmlElement element)
        {
            m_Xmeml = xmeml;
            m_Element = element;
        }

        public string Name()
        {
            return MGXmeml.Text(m_Element, "name") ?? "";
        }

        public MGSequences Sequences()
        {
            return new MGSequences(m_Xmeml, MGXmeml.Children(m_Element, "sequence", true));
        }

        public MGBins Bins()
        {
            return new MGBins(m_Xmeml, MGXmeml.Children(m_Element, "bin", true));
        }
    }
}
