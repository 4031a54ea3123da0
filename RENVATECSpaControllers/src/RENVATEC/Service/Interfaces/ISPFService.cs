using System.Collections.Generic;
using RENVATEC.Data;
using RENVATEC.Data.Models;
using SPF.Client.Administration;

namespace RENVATEC.Service.Interfaces
{
    /// <summary>
    /// Products, parts, their revisions and colour maps read over the user's SPF session, the
    /// matching of revisions to Q-DAS data, and the factory the Pulse pages show.
    /// </summary>
    public interface ISPFService
    {
        void InitializeProductsCache(SPFSession session);
        IList<RENVATECPart> GetProductsList();
        RENVATECPart GetProductPartTree(string productUid);
        IList<MMSCADRevision> GetRevisions(string partUid);
        IList<MMSCADRevision> GetCurrentRevisions();
        byte[] GetCadFile(string cadFileUrl);
        IList<RENVATECPart> GetQdasPartsList(Dictionary<string, QDASPart> qdasParts);
        void MatchQdasData(MMSCADRevision revision, Dictionary<string, QDASCharacteristic> characteristics);
        ColorMapCriteria GetColorMapCriteria(string colorMapId);
        string SetColorMapCriteria(ColorMapCriteria colorMapCriteria);
        RENVATECFactory GetCurrentFactory();
        void SetCurrentFactory(RENVATECFactory factory);
    }
}
