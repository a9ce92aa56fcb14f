/*
 * XML-serializable root with a single CommonUserDataPath element; the empty constructor lets
 * XmlSerializer create it.
 */
using System;
using System.Xml;
using System.Xml.Serialization;


namespace BririVan.Models
{
    [Serializable]
    [XmlRoot]
    public class Configuration
    {
        [XmlElement("CommonUserDataPath")]
        public String CommonUserDataPath;
        public Configuration()
        {
        }
       
    }
}
