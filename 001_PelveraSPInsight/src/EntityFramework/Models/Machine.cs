namespace Pelvera.SPInsight.EntityFramework.Models
{
    /// <summary>
    /// A machine known to the console: its id and its (NetBIOS) name, as kept in the machine file
    /// under TaskManagerBase.MachineConfigFolderPath.
    /// </summary>
    public class Machine
    {
        public string MachineId { get; set; }

        public string MachineName { get; set; }
    }
}
