/*
 * Model of a measurement report that reads its file name and status from the IMMSReport interface
 * and its creation date from IObject, then decodes the file name into user, machine, program,
 * tolerance counts, serial number and timestamp. ParseFileName fills those derived fields and an
 * icon URL chosen by file extension, and CopyFrom uses the tolerance result to fill an empty
 * status. IsOutofTolerance reuses the same parsing on any file name.
 */
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using SPF.Client;
using SPF.Client.DataInterface;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Relationship;

namespace RENVATEC.Data
{
	public class RENVATECReport : RENVATECModel
	{
		public string RENVATECReportReportFile { get; set; }
		public string RENVATECReportStatus { get; set; }
		public string RENVATECReportSerialNo { get; set; }


		// Update query for improve query performance
		public int RENVATECReportDimensionCount { get; set; }
		public int RENVATECReportPositiveToleranceCount { get; set; }
		public int RENVATECReportNegativeToleranceCount { get; set; }
		public int RENVATECReportInToleranceCount { get; set; }
		public bool IsAllDimensionsInTolerance { get; set; }

		public string MachineName { get; set; }
		public string ProgramName { get; set; }
		public string UserName { get; set; }
		public string ReportTypeImage { get; set; }
		public string RENVATECFileURL { get; set; }

		public virtual RENVATECExecuteRecord RENVATECExecuteRecord { get; set; }
		public virtual RENVATECFile RENVATECFile { get; set; }

		public RENVATECReport()
		{

		}

		public RENVATECReport(string strUID) : base(strUID)
		{
		}

		public RENVATECReport(IObject obj) : base(obj)
		{
		}

		public override void CopyFrom(IObject obj)
		{
			var propertyValue = GetPropertyValue(obj, "IMMSReport", "RENVATECReportReportFile", typeof(string));
			if (propertyValue != null)
			{
				RENVATECReportReportFile = (string)propertyValue;
			}

			// The creation date read here may be replaced by the timestamp decoded from the file
			// name in ParseFileName.
			propertyValue = GetPropertyValue(obj, "IObject", "CreationDate", typeof(DateTime));
			if (propertyValue != null)
			{
				CreationDate = (DateTime)propertyValue;
			}

			propertyValue = GetPropertyValue(obj, "IMMSReport", "RENVATECReportStatus", typeof(string));
			if (propertyValue != null)
			{
				RENVATECReportStatus = (string)propertyValue;
			}
			// Must run after RENVATECReportReportFile is read; the status falls back to the tolerance
			// result only when the server has none.
			ParseFileName();
			if (string.IsNullOrEmpty(RENVATECReportStatus))
			{
				RENVATECReportStatus = IsAllDimensionsInTolerance ? "Qualified" : "Outoftol";
			}
		}

		public override bool CopyTo(IObject obj)
		{
			var originalValueChanged = base.CopyTo(obj);

			// Add interface ISPFFileComposition if it not contains
			if (!obj.Interfaces.Contains("ISPFFileComposition"))
			{
				// The interface is added before the writes and is not counted in the returned
				// change flag.
				obj.Interfaces.Add("ISPFFileComposition");
			}

			originalValueChanged = originalValueChanged |
									SetPropertyValue(obj, "IMMSReport", "RENVATECReportReportFile", typeof(string), RENVATECReportReportFile) |
									SetPropertyValue(obj, "IMMSReport", "RENVATECReportStatus", typeof(string), RENVATECReportStatus);
			// An unset date is skipped so the server's creation date is not overwritten with an
			// empty one.
			if (CreationDate != DateTime.MinValue)
			{
				originalValueChanged = originalValueChanged |
										   SetPropertyValue(obj, "IObject", "CreationDate", typeof(DateTime), CreationDate);
			}
			return originalValueChanged;
		}

		public override void CopyProperties(RENVATECModel renvatecModel)
		{
			base.CopyProperties(renvatecModel);
			// Only the report file name is copied; status and the fields derived by ParseFileName
			// are not recomputed here.
			RENVATECReport renvatecReport = renvatecModel as RENVATECReport;
			if (renvatecReport == null)
			{
				return;
			}
			this.RENVATECReportReportFile = renvatecReport.RENVATECReportReportFile;
		}

		private void ParseFileName()
		{
			if (string.IsNullOrEmpty(RENVATECReportReportFile))
			{
				return;
			}

			// Splits on double hyphens. For "u--m--p--2--10--1--s--T.pdf" with T a 14-digit
			// timestamp: negative 2, dimensions 10, positive 1, so in-tolerance is 10 - 1 - 2 = 7
			// and IsAllDimensionsInTolerance is false.
			Regex regex = new Regex(@"\-\-");
			string[] result = regex.Split(RENVATECReportReportFile.Trim());
			if (result.Length >= 8)
			{
				UserName = result[0];
				MachineName = result[1];
				ProgramName = result[2];

				int count = 0;
				// Parts 3, 4 and 5 are the negative, total and positive counts in that order; a
				// part that doesn't parse leaves its count unchanged.
				if (int.TryParse(result[3], out count))
				{
					RENVATECReportNegativeToleranceCount = count;
				}

				if (int.TryParse(result[4], out count))
				{
					RENVATECReportDimensionCount = count;
				}

				if (int.TryParse(result[5], out count))
				{
					RENVATECReportPositiveToleranceCount = count;
				}

				RENVATECReportInToleranceCount = RENVATECReportDimensionCount - RENVATECReportPositiveToleranceCount - RENVATECReportNegativeToleranceCount;
				IsAllDimensionsInTolerance = RENVATECReportPositiveToleranceCount == 0 &&
											 RENVATECReportNegativeToleranceCount == 0;
				RENVATECReportSerialNo = result[6];

				DateTime dateTime;
				// Only the text before the first dot of the last part is parsed, so an extension
				// is ignored; a mismatch keeps the current CreationDate.
				if (DateTime.TryParseExact(result[7].Split('.')[0], "yyyyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, out dateTime))
				{
					CreationDate = dateTime;
				}
			}
			else if (result.Length >= 5 && result.Length < 8)
			{
				// With 5 to 7 parts the counts and IsAllDimensionsInTolerance keep their previous
				// values; one part or exactly 4 parts set no names at all.
				UserName = result[0];
				MachineName = result[1];
				ProgramName = result[2];
				RENVATECReportSerialNo = result[3];
			}
			else if (result.Length <= 3 && result.Length > 1)
			{
				ProgramName = result[0];
				RENVATECReportSerialNo = result[1];
			}
			ReportTypeImage = CreateReportTypeURL(RENVATECReportReportFile);
		}

		/// <summary>
		/// Create URL from file name
		/// </summary>
		private string CreateReportTypeURL(string fileName)
		{
			if (string.IsNullOrEmpty(fileName))
			{
				return string.Empty;
			}
			string strURL = CreatePictureFileURL();
			// Without a dot LastIndexOf gives -1, so the whole name is taken as the extension and
			// a name longer than 10 characters gives no icon.
			string strFileExtesion = fileName.Substring(fileName.LastIndexOf('.') + 1);
			if (strFileExtesion.Length > 10)
			{
				return string.Empty;
			}
			switch (strFileExtesion.ToLower())
			{
				case "pdf":
					strURL += "DefaultPDF.jpg";
					break;
				case "rtf":
					strURL += "DefaultRTF.jpg";
					break;
				case "xls":
					strURL += "DefaultExcel.jpg";
					break;
				case "xlsx":
					strURL += "DefaultExcel.jpg";
					break;
				case "csv":
					strURL += "DefaultExcel.jpg";
					break;
				default:
					strURL += "DefaultPDF.jpg";
					break;
			}
			return strURL;
		}

		/// <summary>
		/// Check whether the report file name marks dimensions out of tolerance
		/// </summary>
		public bool IsOutofTolerance(string reportFileName)
		{

			// Overwrites this model's report file and parsed fields; the answer reflects the
			// counts only when the name has at least 8 parts, otherwise the previous state.
			RENVATECReportReportFile = reportFileName;
			ParseFileName();
			return !IsAllDimensionsInTolerance;
		}

	}
}
