/*
 * Sends a heartbeat report every three seconds once collection starts. BeginCollect creates the
 * timer and wires OnTimedEvent to it, and OnCollect enables it, so BeginCollect must run first.
 * Each tick builds a "Data" element with scope Heartbeat, the job id, a fixed health index of 5,
 * the UTC time and the process working set. The rewound message stream is then passed to the
 * messaging notification channel.
 */
namespace Collectors
{
	using System;
	using System.Timers;
	using Infrastructure;
		
	internal partial class AgentHealthDataCollector : DataCollectorBase
	{
		#region Instance Properties
		protected internal CollectorSettings Manager
		{
			get
			{
				return this.m_Manager;
			}
		}
		#endregion
		#region Constructors
		internal AgentHealthDataCollector(CollectorSettings manager) : base("AgentHealthDataCollector", manager)
		{
			this.m_Manager = manager;
		}
		#endregion
		#region Instance Methods
		protected override bool BeginCollect()
		{
			// The interval is in milliseconds, so 3000.0 fires every 3 seconds. The timer is only
			// created here; it does not tick until OnCollect enables it.
			this.timer = new System.Timers.Timer(3000.0);
			this.timer.Elapsed += new ElapsedEventHandler(this.OnTimedEvent);
			return true;
		}

		private void OnTimedEvent(object sender, ElapsedEventArgs e)
		{
			this.BrodcastHealthData();
		}

		protected override bool OnCollect()
		{
			// Enabling the timer starts the repeating ticks. Each tick runs BrodcastHealthData on
			// its own, so this method returns at once while heartbeats keep going.
			this.timer.Enabled = true;
			return true;
		}

		protected override bool EndCollect()
		{
			return true;
		}

		private bool BrodcastHealthData()
		{
			bool result = false;
			try
			{
                // When the evaluation period has expired, the method returns false before any
                // message is created, so nothing is sent on that tick.
                if (Pelvera.Windows.Application.Usage.Product.IsEvalPeriodExpired)
				{
					return false;
				}
				ReportMessage message = this.CreateMessage();
				
				System.Xml.XmlWriter xmlWriter;
				using (xmlWriter = this.CreateXmlWriter(message))
				{
					xmlWriter.WriteStartElement("Data");
					XmlElementWriter.WriteElement<string>(xmlWriter, "Scope", "Heartbeat");
					xmlWriter.WriteStartElement("Body");
					XmlElementWriter.WriteElement<string>(xmlWriter, "JobId", this.Manager.JobID);
					XmlElementWriter.WriteElement<int>(xmlWriter, "HealthIndex", 5);
					XmlElementWriter.WriteElement<DateTime>(xmlWriter, "HealthOn", DateTime.UtcNow);
					XmlElementWriter.WriteElement<long>(xmlWriter, "Memory", Environment.WorkingSet);
					xmlWriter.WriteEndElement();
					xmlWriter.Flush();
					xmlWriter.Close();
				}
				// The message stream is rewound so the consumer reads the XML from its first byte.
				message.MessageStream.Position = 0L;
				this.messaging.OnNotificationSend(message.MessageStream);
				result = true;
			}
			catch (Exception ex)
			{
				// Only the exception message is logged. The result stays false, and the next tick
				// tries again.
				DiagnosticsHost.ErrorLogHost.Instance().WriteLine("AgentHealthDataCollector", "BroadcastHealthData", new string[]
				{
					ex.Message
				});
			}
			return result;
		}
		#endregion
	}
}
