namespace Core.Reports
{
	using System;

	/// <summary>
	/// Event data telling listeners whether the named report has anything to display.
	/// </summary>
	public class ShowDataUpdateEventArgs : EventArgs
	{
		private bool showData;
		private string reportName;
		#region Constructor

		/// <summary>
		/// Initializes a new instance of the <see cref="ShowDataUpdateEventArgs"/> class.
		/// </summary>
		/// <param name="showData"> if set to <c>true</c> the report has data. </param>
		/// <param name="reportName"> Name of the report. </param>
		public ShowDataUpdateEventArgs(bool showData, string reportName)
		{
			// Both values are fixed at construction and cannot be changed afterwards.
			this.showData = showData;
			this.reportName = reportName;
		}

		#endregion

		/// <summary>
		/// Gets the name of the report.
		/// </summary>
		/// <value> The name of the report. </value>
		public string ReportName
		{
			get
			{
				return reportName;
			}
		}

		/// <summary>
		/// Gets a value indicating whether show data.
		/// </summary>
		/// <value> <c>true</c> if the report has data to show; otherwise, <c>false</c> . </value>
		public bool ShowData
		{
			get
			{
				return showData;
			}
		}

	}
}
