using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using IEnd2Rel = SPF.Client.Schema.Collection.IRelDictionary;
using IRels = SPF.Client.Schema.Collection.IRelDictionary;

namespace RENVATEC.Data.SPFHelper {

    /// <summary>
    /// Complex structure encpsulating a 
    /// SPF document [poDocMaster, poDocRevision, poDocVersion] 
    /// AND File it self
    /// </summary>
    /// <seealso cref="ISPFDocumentMaster"/> 
    /// <seealso cref="ISPFDocumentRevision"/>
    /// <seealso cref="ISPFDocumentVersion"/>
    /// <seealso cref="ISPFFile"/>
    public class SPFComplexDocument {
        /// <summary>
        /// The master, revision and version are fixed when the object is constructed; only File can
        /// change later.
        /// </summary>
        private readonly ISPFDocumentMaster _documentMaster;
        private readonly ISPFDocumentRevision _documentRevision;
        private readonly ISPFDocumentVersion _documentVersion;
        private IObjectDictionary _allRevisions;
        private string _productID = string.Empty;
        private string _productRevision = string.Empty;

        /// <summary>
        /// constructor function, all parameters are valid IObjects
        /// </summary>
        /// <param name="pobjDocMaster"> ISPFDocumentMaster</param>
        /// <param name="pobjDocRev"> ISPFDocumentRevision</param>
        /// <param name="pobjDocVer"> ISPFDocumentVersion</param>
        public SPFComplexDocument(ISPFDocumentMaster pobjDocMaster, ISPFDocumentRevision pobjDocRev, ISPFDocumentVersion pobjDocVer) {
            File = null;
            _documentMaster = pobjDocMaster;
            _documentRevision = pobjDocRev;
            _documentVersion = pobjDocVer;
        }

        /// <summary>
        /// This constructor will determine the appropriate IObjects to instantiate from the 
        /// complex document.
        /// <para>You may send IObject of SPFDesignDocMaster, SPFDesignDocRevision or SPFDesignDocVersion</para>
        /// <para>poDocument may be IObject of SPFDesignDocMaster, SPFDesignDocRevision or SPFDesignDocVersion</para>
        /// <para>If an SPFDesignDocMaster is passed in the current revision will need to be determined.
        /// The current revision is based upon SPFRevState not being e1SUPERSEDED
        /// </para>
        /// </summary>
        /// <param name="pobjDocument">IObject of SPFDesignDocMaster, SPFDesignDocRevision or SPFDesignDocVersion</param>
        public SPFComplexDocument(IObject pobjDocument) {
            this.File = null;
            // The class UIDs are matched exactly; any other class leaves all three references null
            // with no error.
            if (pobjDocument.ClassDefinitionUID == "SPFDesignDocVersion") {
                _documentVersion = (ISPFDocumentVersion) pobjDocument.Interfaces["ISPFDocumentVersion"];
                _documentRevision = _documentVersion.GetDocumentRevision();
                _documentMaster = _documentRevision.GetDocumentMaster();
                return;
            }
            if (pobjDocument.ClassDefinitionUID == "SPFDesignDocRevision") {
                _documentRevision = (ISPFDocumentRevision) pobjDocument.Interfaces["ISPFDocumentRevision"];
                _documentMaster = _documentRevision.GetDocumentMaster();
                _documentVersion = _documentRevision.GetDocumentVersion();
                return;
            }
            if (pobjDocument.ClassDefinitionUID == "SPFDesignDocMaster") {
                _documentMaster = (ISPFDocumentMaster) pobjDocument.Interfaces["ISPFDocumentMaster"];
                IObjectDictionary oRevisions = _documentMaster.GetDocumentRevisions();
                // After sorting, the last revision that is not superseded wins, because later
                // matches overwrite earlier ones.
                oRevisions.Sort();
                IObjectEnumerator oRevisionsEnum = oRevisions.GetEnumerator();
                while (oRevisionsEnum.MoveNext()) {
                    var docRevision = (ISPFDocumentRevision)oRevisionsEnum.Value.Interfaces["ISPFDocumentRevision"];
                    // Both the enum-style name and the display name of the superseded state are
                    // checked.
                    if (docRevision.SPFRevState != "e1SUPERSEDED" && docRevision.SPFRevState != "Superseded") {
                        _documentRevision = docRevision;
                    }
                }
                // If every revision is superseded, the revision and version stay null.
                if (_documentRevision != null) {
                    _documentVersion = _documentRevision.GetDocumentVersion();
                }
            }
        }

        /// <summary>
        /// Get the cached Product Revision ID value
        /// </summary>
        public string ProductRevision {
            get {
                // An empty value is read again on every access, so it is only cached once it is
                // not empty.
                if (string.IsNullOrEmpty(_productRevision) && _documentRevision.IObject.Interfaces["IMMSExternalProductRevision"] != null &&
                    _documentRevision.IObject.Interfaces["IMMSExternalProductRevision"].Properties["ProductRevisionRevision"] != null) {
                    _productRevision = _documentRevision.IObject.Interfaces["IMMSExternalProductRevision"].Properties["ProductRevisionRevision"].DisplayValue;
                }
                return _productRevision;
            }
        }

        /// <summary>
        /// Get the cached ProductID value
        /// </summary>
        public string ProductID {
            get {
                if (string.IsNullOrEmpty(_productID) && _documentMaster.IObject.Interfaces["IMMSExternalProduct"] != null &&
                    _documentMaster.IObject.Interfaces["IMMSExternalProduct"].Properties["RENVATECProductProductID"] != null) {
                    _productID = _documentMaster.IObject.Interfaces["IMMSExternalProduct"].Properties["RENVATECProductProductID"].DisplayValue;
                }
                return _productID;
            }
        }

        /// <summary>
        /// Get the DocumentMaster Interface uses during construction
        /// </summary>
        public ISPFDocumentMaster DocumentMaster {
            get { return _documentMaster; }
        }

        /// <summary>
        /// Get the DocumentRevision Interface uses during construction
        /// </summary>
        public ISPFDocumentRevision DocumentRevision {
            get { return _documentRevision; }
        }

        /// <summary>
        /// Get the DocumentVersion Interface uses during construction
        /// </summary>
        public ISPFDocumentVersion DocumentVersion {
            get { return _documentVersion; }
        }

        /// <summary>
        /// Get the File Interface uses during construction
        /// </summary>
        public ISPFFile File { get; set; }

        /// <summary>
		/// A collection of all ISPFFile IObjects contained within the current ISPFDocumentVersion.
		/// <footer>
		/// <para>A FileComposition relationship exists between an ISPFDocumentVersion [end2] and ISPFFile [end1].</para>
		/// </footer>
		/// </summary>
		/// <returns>collection of ISPFFile instances.</returns>
		public IObjectDictionary GetFiles() {
            // Returns null, not an empty collection, when there is no version.
            if (_documentVersion != null) {
                IObject vObject = _documentVersion.IObject;
                IEnd2Rel vRel = vObject.GetEnd2Relationships();
                IRels tRels = vRel.GetRels("SPFFileComposition");
                // The version is end 2 of SPFFileComposition, so the files are read from end 1.
                return tRels.GetEnd1s();
            }
            return null;
        }


        /// <summary>
		/// A collection of all ISPFFile IObjects contained within the current ISPFDocumentVersion.
		/// </summary>
		/// <param name="peExpandSource">
		/// <para>ExpandRelationSource.cExpandAll Source - Refreshes the relationship collection from the server. (I.E. Ignores the local cache of objects)</para>
		/// <para>ExpandRelationSource.cExpandDatabase Source - Only validates if the relationship exists between the two objects. (DOES NOT restrieve relationship collection)</para>
		/// <para>ExpandRelationSource.cExpandLocal Source - Will use whatever is in the local cache of objects. The relationship will only exists in the local cache.It is more efficient to expand from the local definition.</para>
		/// <para>ExpandRelationSource.cExpandDatabase then Local - Will use local cache of relationships.</para>
		/// </param>
		/// <returns>collection of ISPFFile Instances </returns>
		public IObjectDictionary GetFiles(ExpandRelationSource peExpandSource) {
            if (_documentVersion != null) {
                IObject vObject = _documentVersion.IObject;
                IEnd2Rel vRel = vObject.GetEnd2Relationships();
                IRels tRels = vRel.GetRels("SPFFileComposition", peExpandSource);
                return tRels.GetEnd1s();
            }
            return null;
        }

        /// <summary>
        /// This method will get all revision for the instantiate IDocumentMaster
        /// </summary>
        /// <param name="refresh">Boolean flag to reload all revisions from the server</param>
        internal IObjectDictionary GetAllRevisions(bool refresh = false) {
            // The cached list is reused unless refresh is requested; refresh reads from the
            // server, and the normal path uses the database and then the local cache.
            if ((_allRevisions == null || refresh) && (_documentMaster != null)) {
                ExpandRelationSource source = ExpandRelationSource.cExpandDatabaseThenLocal;
                if (refresh) {
                    source = ExpandRelationSource.cExpandAll;
                }
                _allRevisions = _documentMaster.IObject.GetEnd1Relationships().GetRels("SPFDocumentRevisions", source).GetEnd2s();
            }
            return _allRevisions;
        }
    }
}
