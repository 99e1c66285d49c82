// Stand-in for MGBins and MGBin of the FCP XML object model MGDFCPOM: the bin elements of a
// project or bin, with the sequences and bins in their children.
using System.Collections.Generic;
using System.Xml;

namespace MGDFCPOM
{
    public class MGBins
    {
        private readonly MGXmeml m_Xmeml;
        private readonly List<XmlElement> m_Elements;

        internal MGBins(MGXmeml xmeml, List<XmlElement> elements)
        {
            m_Xmeml = xmeml;
            m_Elements = elements;
        }

        public int Size()
        {
            return m_Elements.Count;
        }

        public MGBin Bin(int i)
        {
            return new MGBin(m_Xmeml, m_Elements[i]);
        }
    }

    public class MGBin
    {
        private readonly MGXmeml m_Xmeml;
        protected readonly XmlElement m_Element;

        internal MGBin(MGXmeml xmeml, XmlElement element)
        {
            m_Xmeml = xmeml;
            m_Element = element;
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
