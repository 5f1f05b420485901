/*
 * Maps the anlageninfo query. The request has no members and serializes to an empty <anlageninfo>
 * element, while the reply's attributes fill the properties below.
 */
using System.Xml.Serialization;

namespace STSPluginLib.XML
{
    /// <summary>
    /// Anlageninfo (Anfrage)
    /// </summary>
    [XmlRoot("anlageninfo")]
    public class STSAnlageninfoCommand
    {
    }

    /// <summary>
    /// Anlageninfo (Antwort)
    /// </summary>
    [XmlRoot("anlageninfo")]
    public sealed class STSAnlageninfoResponse
    {
        [XmlAttribute("simbuild")]
        public int SimBuild { get; set; }

        [XmlAttribute("name")]
        public string Name { get; set; }

        [XmlAttribute("region")]
        public string Region { get; set; }

        [XmlAttribute("aid")]
        public int AID { get; set; }

        [XmlAttribute("online")]
        public bool Online { get; set; }

        /// <summary>
        /// Identity is AID alone: two replies with the same AID are equal even if name, region or
        /// build differ, and GetHashCode returns AID itself to match.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is STSAnlageninfoResponse o)
            {
                return o.AID == this.AID;
            }
            return false;
        }

        public override int GetHashCode()
        {
            return this.AID;
        }

        public override string ToString()
        {
            return $"STSAnlageninfoResponse [SimBuild = {SimBuild}, Name = {Name}, Region = {Region}, AID = {AID}, Online = {Online}]";
        }
    }
}
