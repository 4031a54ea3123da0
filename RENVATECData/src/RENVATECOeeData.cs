/*
 * Holds availability and performance percentages and derives a rounded OEE value.
 */
using System;

namespace RENVATEC.Data
{
	public class RENVATECOeeData : RENVATECModel
	{
		public double Availablity { get; set; }
		public double Performance { get; set; }
		public double OeeValue
		{
			get
			{
				// 85 and 90 give 76.5, rounded to even: 76.
				return Math.Round(Availablity * Performance / 100d, 0);
			}
		}

		public RENVATECOeeData()
		{
			UID = Guid.NewGuid().ToString();
		}
	}
}
