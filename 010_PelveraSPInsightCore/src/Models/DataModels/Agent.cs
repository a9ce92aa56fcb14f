/*
 * Entity row for an agent, with integer key Id and string agent id, server name and port.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class Agent
    {
        [Key]
        public int Id { get; set; }
        public String AgentId { get; set; }
        public String ServerName { get; set; }
        public String Port { get; set; }

      }
}
