/*
 * Maps the wege query: an empty request and a reply listing <shape> and <connector> elements
 * directly under the root. Shapes carry a type, a name and an enr, and are identified by enr
 * alone. Each connector pairs two enr values with two names.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace STSPluginLib.XML
{
    /// <summary>
    /// Wege (Anfrage)
    /// </summary>
    [XmlRoot("wege")]
    public class STSWegeCommand
    {

    }

    /// <summary>
    /// Wege (Antwort)
    /// </summary>
    [XmlRoot("wege")]
    public class STSWegeResponse
    {
        [XmlElement("shape")]
        public List<STSShape> Shapes { get; set; } = new List<STSShape>();

        /// <summary>
        /// Inside a reply the element name comes from this XmlElement, so entries are read from
        /// &lt;connector&gt; elements. STSConnection's own XmlRoot applies only when it is
        /// serialized as a root.
        /// </summary>
        [XmlElement("connector")]
        public List<STSConnection> Connections { get; set; } = new List<STSConnection>();

        public override string ToString()
        {
            return $"STSWegeResponse [Shapes = {Shapes.Count}, Connections = {Connections.Count}]";
        }
    }

    [XmlRoot("connection")]
    public class STSConnection
    {
        [XmlAttribute("enr1")]
        public int ENR1 { get; set; }

        [XmlAttribute("enr2")]
        public int ENR2 { get; set; }

        [XmlAttribute("name1")]
        public string Name1 { get; set; }

        [XmlAttribute("name2")]
        public string Name2 { get; set; }

        public override string ToString()
        {
            return $"STSConnection [ENR1 = {ENR1}, ENR2 = {ENR2}, Name1 = {Name1}, Name2 = {Name2}]";
        }
    }

    [XmlRoot("shape")]
    public class STSShape
    {
        [XmlAttribute("type")]
        public int Type { get; set; }

        [XmlAttribute("name")]
        public string Name { get; set; }

        [XmlAttribute("enr")]
        public int ENR { get; set; }

        /// <summary>
        /// Shapes are equal when ENR matches, and GetHashCode returns ENR, regardless of type or
        /// name.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is STSShape s)
            {
                return s.ENR == this.ENR;
            }
            return false;
        }

        public override int GetHashCode()
        {
            return this.ENR;
        }

        public override string ToString()
        {
            return $"STSShape [Type = {Type}, Name = {Name}, ENR = {ENR}]";
        }
    }
}
