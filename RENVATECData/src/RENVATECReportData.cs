/*
 * Holds a named set of up to four numbers and text fields; each constructor assigns a fresh GUID
 * string as UID, and the overloads fill the name with one, two or four values.
 */
using System;

namespace RENVATEC.Data
{
	public class RENVATECReportData : RENVATECModel
	{
		public double Data { get; set; }
		public double Data2 { get; set; }
		public double Data3 { get; set; }
		public double Data4 { get; set; }
		public string Content { get; set; }
		public string DataList { get; set; }
		public string DataList1 { get; set; }

		public RENVATECReportData()
		{
			UID = Guid.NewGuid().ToString();
		}

		public RENVATECReportData(string name, double data)
		{
			UID = Guid.NewGuid().ToString();
			Name = name;
			Data = data;
		}

		public RENVATECReportData(string name, double data, double data2)
		{
			UID = Guid.NewGuid().ToString();
			Name = name;
			Data = data;
			Data2 = data2;
		}

		/// <summary>
		/// Data3 and Data4 are set only by this overload; the others leave them 0.
		/// </summary>
		public RENVATECReportData(string name, double data, double data2, double data3, double data4)
		{
			UID = Guid.NewGuid().ToString();
			Name = name;
			Data = data;
			Data2 = data2;
			Data3 = data3;
			Data4 = data4;
		}
	}
}
