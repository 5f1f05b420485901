/*
 * Maps ereignis messages: the request names a train by zid and an event kind by art. The reply
 * reuses every train detail attribute of STSZugdetailsResponse and adds art. The connection sends
 * the request without awaiting a reply and parses pushed <ereignis> lines into
 * STSEreignisResponse.
 */
using System.Xml.Serialization;

namespace STSPluginLib.XML
{
    /// <summary>
    /// Constant art values. The request passes art through as given, so any other string can be
    /// sent as well.
    /// </summary>
    public static class STSEreignisArt
    {
        public const string EINFAHRT = "einfahrt";
        public const string AUSFAHRT = "ausfahrt";
        public const string ANKUNFT = "ankunft";
        public const string ABFAHRT = "abfahrt";
        public const string ROTHALT = "rothalt";
        public const string WURDEGRUEN = "wurdegruen";
        public const string KUPPELN = "kuppeln";
        public const string FLÜGELN = "fluegeln";
    }
    /// <summary>
    /// Ereignis (Anfrage)
    /// </summary>
    [XmlRoot("ereignis")]
    public class STSEreignisCommand
    {
        public STSEreignisCommand() { }
        public STSEreignisCommand(int zid, string art)
        {
            ZID = zid;
            Art = art;
        }

        [XmlAttribute("zid")]
        public int ZID { get; set; }

        [XmlAttribute("art")]
        public string Art { get; set; }
    }

    /// <summary>
    /// Ereignis (Antwort)
    /// </summary>
    [XmlRoot("ereignis")]
    public class STSEreignisResponse : STSZugdetailsResponse
    {
        [XmlAttribute("art")]
        public string Art { get; set; }

        /// <summary>
        /// Equality is by ZID only, so two events of different kinds for the same train compare
        /// equal; the hash is ZID itself.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is STSEreignisResponse o)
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
            return $"STSEreignisResponse [Art = {Art}, ZID = {ZID}, Name = {Name}, Verspätung = {Verspätung}, Gleis = {Gleis}, PlanGleis = {PlanGleis}, Von = {Von}, Nach = {Nach}, Sichtbar = {Sichtbar}, AmGleis = {AmGleis}, UserText = {UserText}, UserTextSender = {UserTextSender}, HinweisText = {HinweisText}]";
        }
    }
}
