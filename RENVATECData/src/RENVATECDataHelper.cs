/*
 * Supplies a static lookup from each listed RENVATECFileType to a fixed role identifier string in
 * braced GUID format. The table is built on the first read of RENVATECFileRole, and the same
 * instance is returned on every later read.
 */
using System.Collections.Generic;

using RENVATEC.Unity;

using SPF.Client;
using SPF.Client.Schema.Interface;

namespace RENVATEC.Data
{
    public class RENVATECDataHelper
    {
        private static Dictionary<RENVATECFileType, string> _renvatecFileRole;
        /// <summary>
        /// A dictionary list of file type and the correspondent file role
        /// </summary>
        public static Dictionary<RENVATECFileType, string> RENVATECFileRole
        {
            get
            {
                // Later reads return the cached table, so any edit a caller makes to the returned
                // dictionary is seen by all later readers.
                if (_renvatecFileRole != null)
                {
                    return _renvatecFileRole;
                }
                // Only the nine types listed here have entries. Reading any other type through the
                // indexer throws KeyNotFoundException, while TryGetValue returns false.
                _renvatecFileRole = new Dictionary<RENVATECFileType, string>
                {
                    {RENVATECFileType.CAD, "{383631A0-3C72-41DE-8BFF-FBEC0AEFBD6C}"},
                    {RENVATECFileType.General, "{8DC0EA66-A0BB-45C5-96C2-46F35A810F76}"},
                    {RENVATECFileType.Icon, "{48978ABE-9C06-460E-9472-96E26ED2DD5F}"},
                    {RENVATECFileType.Image, "{5819E762-9376-42EC-A489-0DC77CDC0473}"},
                    {RENVATECFileType.Prob, "{290BDEFB-A3D4-496D-9EE0-CA2E33545AC0}"},
                    {RENVATECFileType.Program, "{B3A915D3-1CFE-45FD-99AC-C638CE9282E9}"},
                    {RENVATECFileType.Readme, "{CDF17D46-F3BC-4FCB-BA88-CD16205E106E}"},
                    {RENVATECFileType.Report, "{60152CB5-DF97-4A0C-AC59-BBFC9AC95C46}"},
                    {RENVATECFileType.Inspect, "{D9320516-9A5A-4A42-9101-621117ECF6EF}"}
                };
                return _renvatecFileRole;
            }
        }
    }
}
