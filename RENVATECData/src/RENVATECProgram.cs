/*
 * Model of a program that maps seven IMMSProgram properties to and from a server object and adds
 * values derived from them: a picture URL, a man-hour time string, a version number and the list
 * of related factories. The IObject constructor runs the base copy, which calls CopyFrom, and only
 * afterwards Initialize creates the collection lists. CopyTo marks the server object with
 * ISPFFileComposition so the base file helpers can later find attached files.
 */
using System;
using System.Collections.Generic;
using SPF.Client;
using SPF.Client.DataInterface;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Relationship;
using SPF.Client.Schema.Type;

namespace RENVATEC.Data
{
	public class RENVATECProgram : RENVATECModel
	{
		/// <summary>
		/// Program version
		/// </summary>
		public string RENVATECProgramVersion { get; set; }
		/// <summary>
		/// IsUpgradeVersion and IsNewestVersion are not read or written by any copy method in this
		/// class.
		/// </summary>
		public bool IsUpgradeVersion { get; set; }
		public bool IsNewestVersion { get; set; }
		public DateTime RENVATECProgramPublishTime { get; set; }
		public bool RENVATECProgramStop { get; set; }
		public double RENVATECProgramManHour { get; set; }
		public string RENVATECProgramReportPath { get; set; }
		public string RENVATECProgramNote { get; set; }
		public virtual RENVATECBatchProgram RENVATECBatchProgram { get; set; }
		public virtual IList<RENVATECExecuteRecord> RENVATECExecuteRecords { get; set; }

		public string RENVATECLinkedInUID { get; set; }
		public virtual IList<RENVATECLinkedIn> RENVATECLinkedIns { get; set; }
		public virtual IList<RENVATECGroupProgramRel> RENVATECGroupProgramRels { get; set; }
		public virtual IList<RENVATECMachineProgramRel> RENVATECMachineProgramRels { get; set; }
		public virtual IList<RENVATECFactoryProgramRel> RENVATECFactoryProgramRels { get; set; }
		public virtual IList<RENVATECFile> RENVATECFiles { get; set; }
		public string RENVATECFactoryUID { get; set; }

		public virtual RENVATECFactory RENVATECFactory { get; set; }

		// The name of User defined program picture file name
		public string RENVATECProgramPictureFile { get; set; }
		public bool RENVATECFilePictureChanged { get; set; }

		// The URL of program picture file
		private string _filePictureURL = string.Empty;
		/// <summary>
		/// An empty or null backing value means computed: each get then rebuilds the URL from the
		/// picture file name, so setting an empty string restores the default.
		/// </summary>
		public string RENVATECFilePictureURL
		{
			get
			{
				if (string.IsNullOrEmpty(_filePictureURL))
				{
					return CreatePictureFileURL();
				}
				return _filePictureURL;
			}
			set { _filePictureURL = value; }
		}

		/// <summary>
		/// Treats RENVATECProgramManHour as minutes, rounded; e.g. 90.4 shows "01:30:00". The hh format
		/// drops whole days, so 1500 shows "01:00:00".
		/// </summary>
		public string RENVATECProgramManHourString
		{
			get
			{
				TimeSpan t = new TimeSpan(0, 0, Convert.ToInt32(this.RENVATECProgramManHour), 0);
				return t.ToString(@"hh\:mm\:ss");
			}
		}

		/// <summary>
		/// Throws if RENVATECFactoryProgramRels was set to null after Initialize.
		/// </summary>
		public IList<RENVATECFactory> RENVATECFactories
		{
			get
			{
				IList<RENVATECFactory> factories = new List<RENVATECFactory>();
				foreach (RENVATECFactoryProgramRel factoryProgramRel in RENVATECFactoryProgramRels)
				{
					factories.Add(factoryProgramRel.RENVATECFactory);
				}
				return factories;
			}
		}

		// return RENVATECProgramVersion Number
		public int VersionNumber
		{
			get
			{
				int nVersion = 0;
				// Drops the first character and parses the rest, e.g. "V12" gives 12; a
				// one-character string, a non-numeric rest or a null version gives 0.
				if (!string.IsNullOrEmpty(RENVATECProgramVersion))
				{
					int.TryParse(RENVATECProgramVersion.Substring(1), out nVersion);
				}
				return nVersion;
			}
		}

		public RENVATECProgram()
		{
			// Each constructor calls Initialize so the lists created there exist after
			// construction.
			Initialize();
		}

		public RENVATECProgram(string strUID) : base(strUID)
		{
			Initialize();
		}

		public RENVATECProgram(IObject obj)
			: base(obj)
		{
			Initialize();
		}

		public override void CopyFrom(IObject obj)
		{
			// Each property is copied only when present and non-empty; missing ones keep their
			// current values, and numbers that fail to parse read as 0.
			var propertyValue = GetPropertyValue(obj, "IMMSProgram", "RENVATECProgramPublishTime", typeof(DateTime));
			if (propertyValue != null)
			{
				RENVATECProgramPublishTime = (DateTime)propertyValue;
			}

			propertyValue = GetPropertyValue(obj, "IMMSProgram", "RENVATECProgramVersion", typeof(string));
			if (propertyValue != null)
			{
				RENVATECProgramVersion = (string)propertyValue;
			}

			propertyValue = GetPropertyValue(obj, "IMMSProgram", "RENVATECProgramNote", typeof(string));
			if (propertyValue != null)
			{
				RENVATECProgramNote = (string)propertyValue;
			}

			propertyValue = GetPropertyValue(obj, "IMMSProgram", "RENVATECProgramStop", typeof(bool));
			if (propertyValue != null)
			{
				RENVATECProgramStop = (bool)propertyValue;
			}

			propertyValue = GetPropertyValue(obj, "IMMSProgram", "RENVATECProgramReportPath", typeof(string));
			if (propertyValue != null)
			{
				RENVATECProgramReportPath = (string)propertyValue;
			}

			propertyValue = GetPropertyValue(obj, "IMMSProgram", "RENVATECProgramManHour", typeof(double));
			if (propertyValue != null)
			{
				RENVATECProgramManHour = (double)propertyValue;
			}
			propertyValue = GetPropertyValue(obj, "IMMSProgram", "RENVATECProgramPictureFile", typeof(string));
			if (propertyValue != null)
			{
				RENVATECProgramPictureFile = (string)propertyValue;
			}
		}

		public override bool CopyTo(IObject obj)
		{
			// The base name check runs first, then every property write runs because of the
			// non-short-circuit |; the result is true if anything changed.
			var originalModelValueChanged = base.CopyTo(obj);

			// Copy RENVATEC value to Point domain's Program object
			bool valueChanged =
			originalModelValueChanged |
			SetPropertyValue(obj, "IMMSProgram", "RENVATECProgramPublishTime", typeof(DateTime), RENVATECProgramPublishTime) |
			SetPropertyValue(obj, "IMMSProgram", "RENVATECProgramVersion", typeof(string), RENVATECProgramVersion) |
			SetPropertyValue(obj, "IMMSProgram", "RENVATECProgramNote", typeof(string), RENVATECProgramNote) |
			SetPropertyValue(obj, "IMMSProgram", "RENVATECProgramStop", typeof(bool), RENVATECProgramStop) |
			SetPropertyValue(obj, "IMMSProgram", "RENVATECProgramReportPath", typeof(string), RENVATECProgramReportPath) |
			SetPropertyValue(obj, "IMMSProgram", "RENVATECProgramManHour", typeof(double), RENVATECProgramManHour) |
			SetPropertyValue(obj, "IMMSProgram", "RENVATECProgramPictureFile", typeof(string), RENVATECProgramPictureFile);

			// Add interface ISPFFileComposition if it not contains
			if (!obj.Interfaces.Contains("ISPFFileComposition"))
			{
				// Added after the writes and not counted in the result, so a call can return false
				// while still adding this interface.
				obj.Interfaces.Add("ISPFFileComposition");
			}

			return valueChanged;
		}

		public override void CopyProperties(RENVATECModel renvatecModel)
		{
			base.CopyProperties(renvatecModel);
			// A source of another model type copies only base fields; relationship lists and the
			// version flags are not copied.
			RENVATECProgram renvatecProgram = renvatecModel as RENVATECProgram;
			if (renvatecProgram == null)
			{
				return;
			}

			this.RENVATECProgramPublishTime = renvatecProgram.RENVATECProgramPublishTime;
			this.RENVATECProgramVersion = renvatecProgram.RENVATECProgramVersion;
			this.RENVATECProgramNote = renvatecProgram.RENVATECProgramNote;
			this.RENVATECProgramStop = renvatecProgram.RENVATECProgramStop;
			this.RENVATECProgramReportPath = renvatecProgram.RENVATECProgramReportPath;
			this.RENVATECProgramManHour = renvatecProgram.RENVATECProgramManHour;
			this.RENVATECProgramPictureFile = renvatecProgram.RENVATECProgramPictureFile;
		}

		// Create picture URL of default program
		protected override string CreatePictureFileURL()
		{
			string strURL = base.CreatePictureFileURL();

			// No picture file gives a relative path to a built-in default image instead of the
			// file-server URL; otherwise the file name is appended to the base folder URL.
			if (string.IsNullOrEmpty(RENVATECProgramPictureFile))
			{
				strURL = "Content/images/DefaultImages/DefaultProgram_Black.png";
			}
			else
			{
				strURL += RENVATECProgramPictureFile;
			}
			return strURL;
		}

		// Initialization
		private void Initialize()
		{
			// Only these three lists are created; RENVATECLinkedIns, RENVATECGroupProgramRels and
			// RENVATECMachineProgramRels stay null until assigned.
			RENVATECFactoryProgramRels = new List<RENVATECFactoryProgramRel>();
			RENVATECExecuteRecords = new List<RENVATECExecuteRecord>();
			RENVATECFiles = new List<RENVATECFile>();
		}
	}
}
