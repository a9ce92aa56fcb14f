using System;
using System.IO;
using System.Xml.Serialization;
using Pelvera.SPInsight.EntityFramework.Models;

namespace Pelvera.SPInsight.Utilities
{
    /// <summary>
    /// Reads and writes the machine files kept under TaskManagerBase.MachineConfigFolderPath.
    /// </summary>
    public static class ModelXmlOperations
    {
        /// <summary>Writes a machine file for the named machine with a new machine id.</summary>
        public static void SerializeMachineInfo(string machineName, string path)
        {
            Machine machine = new Machine { MachineId = Guid.NewGuid().ToString(), MachineName = machineName };
            using (StreamWriter writer = new StreamWriter(path))
            {
                new XmlSerializer(typeof(Machine)).Serialize(writer, machine);
            }
        }

        /// <summary>Reads a machine file; null when it does not exist.</summary>
        internal static Machine DeserializeMachineInfo(string path)
        {
            if (!File.Exists(path))
            {
                return null;
            }
            using (StreamReader reader = new StreamReader(path))
            {
                return (Machine)new XmlSerializer(typeof(Machine)).Deserialize(reader);
            }
        }
    }
}
