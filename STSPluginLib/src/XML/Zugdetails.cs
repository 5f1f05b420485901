/*
 * Maps the zugdetails query: the request names a train by zid, and the reply's attributes fill the
 * train's details. STSEreignisResponse derives from the reply class and so shares these
 * attributes.
 */
using System.Xml.Serialization;

namespace STSPluginLib.XML
{
    /// <summary>
    /// Zugdetails (Anfrage)
    /// </summary>
    [XmlRoot("zugdetails")]
    public class STSZugdetailsCommand
    {
        public STSZugdetailsCommand() { }
        public STSZugdetailsCommand(int zid)
        {
            ZID = zid;
        }

        [XmlAttribute("zid")]
        public int ZID { get; set; }
    }

    /// <summary>
    /// Zugdetails (Antwort)
    /// </summary>
    [XmlRoot("zugdetails")]
    public class STSZugdetailsResponse
    {
        [XmlAttribute("zid")]
        public int ZID { get; set; }

        [XmlAttribute("name")]
        public string Name { get; set; }

        /// <summary>
        /// The verspaetung attribute is an integer; any other text makes deserialization fail, so
        /// the connection returns null for the whole reply.
        /// </summary>
        [XmlAttribute("verspaetung")]
        public int Verspätung { get; set; }

        [XmlAttribute("gleis")]
        public string Gleis { get; set; }

        [XmlAttribute("plangleis")]
        public string PlanGleis { get; set; }

        [XmlAttribute("von")]
        public string Von { get; set; }

        [XmlAttribute("nach")]
        public string Nach { get; set; }

        [XmlAttribute("hinweistext")]
        public string HinweisText { get; set; }

        [XmlAttribute("usertext")]
        public string UserText { get; set; }

        [XmlAttribute("usertextsender")]
        public string UserTextSender { get; set; }


        /// <summary>
        /// Booleans follow XmlConvert: "true", "false", "1" and "0" parse, and any other text fails
        /// the whole reply.
        /// </summary>
        [XmlAttribute("sichtbar")]
        public bool Sichtbar { get; set; }
        [XmlAttribute("amgleis")]
        public bool AmGleis { get; set; }

        /// <summary>
        /// Identity is ZID only, and GetHashCode returns ZID to match, so replies for the same
        /// train collapse into one entry in a hash set.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is STSZugdetailsResponse o)
            {
                return o.ZID == this.ZID;
            }
            return false;
        }

        public override int GetHashCode()
        {
            return this.ZID;
        }

        public override string ToString()
        {
            return $"STSZugdetailsResponse [ZID = {ZID}, Name = {Name}, Verspätung = {Verspätung}, Gleis = {Gleis}, PlanGleis = {PlanGleis}, Von = {Von}, Nach = {Nach}, Sichtbar = {Sichtbar}, AmGleis = {AmGleis}, UserText = {UserText}, UserTextSender = {UserTextSender}, HinweisText = {HinweisText}]";
        }
    }
}
