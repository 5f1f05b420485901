/*
 * Maps the zugliste query: an empty request and a reply whose <zug> children, each with zid and
 * name, fill Züge. A train's identity is its ZID, which Equals compares and GetHashCode returns
 * directly.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace STSPluginLib.XML
{
    /// <summary>
    /// Zugliste (Anfrage)
    /// </summary>
    [XmlRoot("zugliste")]
    public class STSZuglisteCommand
    {

    }

    /// <summary>
    /// Zugliste (Antwort)
    /// </summary>
    [XmlRoot("zugliste")]
    public class STSZuglisteResponse
    {
        /// <summary>
        /// Starts empty, so a reply without trains gives Count 0 instead of a null list.
        /// </summary>
        [XmlElement("zug")]
        public List<STSZug> Züge { get; set; } = new List<STSZug>();

        public override string ToString()
        {
            return $"STSZuglisteResponse [Züge = {Züge.Count}]";
        }
    }

    [XmlRoot("zug")]
    public class STSZug
    {
        [XmlAttribute("zid")]
        public int ZID { get; set; }

        [XmlAttribute("name")]
        public string Name { get; set; }

        public override bool Equals(object obj)
        {
            if (obj is STSZug z)
            {
                return z.ZID == this.ZID;
            }
            return false;
        }

        public override int GetHashCode()
        {
            return this.ZID;
        }

        public override string ToString()
        {
            return $"STSZug [ZID = {this.ZID}, Name = {this.Name}]";
        }
    }
}
