/*
 * Maps the bahnsteigliste query: an empty request and a reply holding <bahnsteig> elements. Each
 * platform has a name, a haltepunkt flag and <n> children naming its neighbours. Platforms and
 * neighbours are identified by name alone through Equals and GetHashCode.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace STSPluginLib.XML
{
    /// <summary>
    /// Bahnsteigliste (Anfrage)
    /// </summary>
    [XmlRoot("bahnsteigliste")]
    public class STSBahnsteiglisteCommand
    {
    }

    /// <summary>
    /// Bahnsteigliste (Antwort)
    /// </summary>
    [XmlRoot("bahnsteigliste")]
    public class STSBahnsteiglisteResponse
    {
        /// <summary>
        /// XmlElement without a wrapper: each &lt;bahnsteig&gt; directly under the root is appended
        /// here. The list starts empty, so Count is 0 rather than an error when none arrive.
        /// </summary>
        [XmlElement("bahnsteig")]
        public List<STSBahnsteig> Bahnsteige { get; set; } = new List<STSBahnsteig>();
        
        public override string ToString()
        {
            return $"STSBahnsteiglisteResponse [Bahnsteige = {Bahnsteige.Count}]";
        }
    }

    [XmlRoot("bahnsteig")]
    public class STSBahnsteig
    {
        [XmlAttribute("name")]
        public string Name { get; set; }

        [XmlAttribute("haltepunkt")]
        public bool Haltepunkt { get; set; }

        /// <summary>
        /// Same unwrapped mapping for the &lt;n&gt; neighbour children of one platform.
        /// </summary>
        [XmlElement("n")]
        public List<STSBahnsteigNachbar> Nachbarn { get; set; } = new List<STSBahnsteigNachbar>();

        public override bool Equals(object obj)
        {
            if (obj is STSBahnsteig o)
            {
                return o.Name == this.Name;
            }
            return false;
        }

        /// <summary>
        /// A null Name hashes to -1. Two platforms with null names are also equal, since null ==
        /// null is true for strings.
        /// </summary>
        public override int GetHashCode()
        {
            return this.Name == null ? -1 : this.Name.GetHashCode();
        }

        public override string ToString()
        {
            return $"STSBahnsteig [Name = {Name}, Haltepunkt = {Haltepunkt} Nachbarn = {Nachbarn.Count}]";
        }
    }

    [XmlRoot("n")]
    public class STSBahnsteigNachbar
    {
        [XmlAttribute("name")]
        public string Name { get; set; }

        public override bool Equals(object obj)
        {
            if (obj is STSBahnsteigNachbar n)
            {
                return n.Name == this.Name;
            }
            return false;
        }

        public override int GetHashCode()
        {
            return this.Name == null ? -1 : this.Name.GetHashCode();
        }

        public override string ToString()
        {
            return "STSBahnsteigNachbar [Name = " + Name + "]";
        }
    }
}
