/*
 * Groups program models under one model; it reads no properties of its own, so the IObject
 * constructor fills only base fields.
 */
using System.Collections.Generic;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;

namespace RENVATEC.Data
{
	public class RENVATECProgramVersions : RENVATECModel
	{
		public virtual IList<RENVATECProgram> RENVATECPrograms { get; set; }

		public RENVATECProgramVersions()
		{
		}

		public RENVATECProgramVersions(string UID) : base(UID)
		{
		}

		public RENVATECProgramVersions(IObject obj) : base(obj)
		{
		}
	}
}
