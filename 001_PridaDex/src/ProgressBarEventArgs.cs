using System;

namespace PridaDex
{
	///<summary>
	///</summary>
	public class ProgressBarEventArgs : EventArgs
	{
		private readonly int percentage;
		///<summary>
		///</summary>
		///<param name="percentage"></param>
		public ProgressBarEventArgs(int percentage)
		{
			this.percentage = percentage;
		}

		///<summary>
		///</summary>
		///<param name="current"></param>
		///<param name="total"></param>
		public ProgressBarEventArgs(int current, int total)
			: this((int) Math.Round(100.0*(1.0*current/total)))
		{
		}

		///<summary>
		///</summary>
		public int Percentage
		{
			get { return percentage; }
		}
	}
}
