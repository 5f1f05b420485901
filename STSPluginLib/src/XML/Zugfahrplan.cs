/*
 * Maps the zugfahrplan query: the request names a train by zid, and the reply lists its <gleis>
 * stops, each with plan, name, an, ab and flags text. Arrival and departure stay as raw strings
 * for XmlSerializer, with TimeSpan? views layered on top. Replies are equal when their ZIDs match.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace STSPluginLib.XML
{
    /// <summary>
    /// Zugfahrplan (Anfrage)
    /// </summary>
    [XmlRoot(ElementName = "zugfahrplan")]
    public class STSZugfahrplanCommand
    {
        public STSZugfahrplanCommand() { }
        public STSZugfahrplanCommand(int zid)
        {
            ZID = zid;
        }

        [XmlAttribute("zid")]
        public int ZID { get; set; }
    }

    /// <summary>
    /// Zugfahrplan (Antwort)
    /// </summary>
    [XmlRoot(ElementName = "zugfahrplan")]
    public class STSZugfahrplanResponse
    {
        [XmlAttribute("zid")]
        public int ZID { get; set; }

        /// <summary>
        /// Unwrapped list: every &lt;gleis&gt; child of the root becomes one STSZugfahrplan, in
        /// document order. The list is empty when there are none.
        /// </summary>
        [XmlElement("gleis")]
        public List<STSZugfahrplan> Fahrplan { get; set; } = new List<STSZugfahrplan>();

        public override bool Equals(object obj)
        {
            if (obj is STSZugfahrplanResponse o)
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
            return $"STSZugfahrplanResponse [ZID = {ZID}, Fahrplan = {Fahrplan.Count}]";
        }
    }

    [XmlRoot("gleis")]
    public class STSZugfahrplan
    {
        [XmlAttribute("plan")]
        public string Plan { get; set; }

        [XmlAttribute("name")]
        public string Name { get; set; }

        [XmlAttribute("an")]
        public string An { get; set; }
        /// <summary>
        /// Parsed from An on each read and not serialized: "14:05" gives 14 h 5 min, and missing or
        /// malformed text gives null. Setting null stores an empty string.
        /// </summary>
        [XmlIgnore]
        public TimeSpan? AnUhrzeit { get => An.FromTimeString(); set => An = value.ToTimeString(); }

        [XmlAttribute("ab")]
        public string Ab { get; set; }

        /// <summary>
        /// Same conversion for Ab.
        /// </summary>
        [XmlIgnore]
        public TimeSpan? AbUhrzeit { get => Ab.FromTimeString(); set => Ab = value.ToTimeString(); }

        [XmlAttribute("flags")]
        public string Flags { get; set; }

        public override string ToString()
        {
            return "STSZugfahrplan [Plan = " + Plan + ", Name = " + Name + ", An = " + An + ", Ab = " + Ab + ", Flags = " + Flags + "]";
        }
    }
}
