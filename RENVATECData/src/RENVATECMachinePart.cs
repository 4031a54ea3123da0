/*
 * Plain data record for a machine part: identifiers, name, specification, unit and note text, a
 * last-updated date, a deletion flag and a link to its machine. Unlike the other models here it
 * does not derive from RENVATECModel and has no copy methods, so callers fill and read its
 * properties directly.
 */
using RENVATECStrings;
using SPF.Client;
using SPF.Client.Actions;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using System;

namespace RENVATEC.Data
{
    public class RENVATECMachinePart
    {
          public string UID { get; set; }
            /// <summary>
            /// The owning machine appears twice, as this UID string and as the RENVATECMachine
            /// navigation property, and nothing in the class keeps the two in step.
            /// </summary>
            public string RENVATECMachineUID { get; set; }
            public DateTime LastUpdatedDate { get; set; }
            /// <summary>
            /// RENVATECMachinePartID:ID
            /// </summary>
            public string RENVATECMachinePartID { get; set; }
            /// <summary>
            /// RENVATECMachinePartName:名稱
            /// </summary>
            public string Name { get; set; }
            /// <summary>
            /// RENVATECMachinePartSpec:規格
            /// </summary>
            public string RENVATECMachinePartSpec { get; set; }
            /// <summary>
            /// RENVATECMachinePartUnit:單位
            /// </summary>
            public string RENVATECMachinePartUnit { get; set; }
            /// <summary>
            /// RENVATECMachinePartChrID:特殊性
            /// </summary>
            public string RENVATECMachinePartChrID { get; set; }
            /// <summary>
            /// RENVATECMachinePartMEM:備註
            /// </summary>
            public string RENVATECMachinePartMEM { get; set; }
            /// <summary>
            /// RENVATECMachinePartIsDeleted:刪除註記
            /// </summary>
            public bool RENVATECMachinePartIsDeleted { get; set; }
            /// <summary>
            /// Relation to machine
            /// </summary>
            public virtual RENVATECMachine RENVATECMachine { get; set; }
    }
}
